' Reads and writes WMS_ProdWH rows, each holding the stock counters and replenishment settings for
' one product, principal and warehouse. Most shared methods only build SQL text, which the save
' methods join into batches and run either inside a caller's transaction or through one they
' manage themselves. The Populate methods turn dataset rows into cls_WMS_ProdWH objects, and
' PopulatePrincipal, PopulateWarehouse and PopulateProduct add display codes from related tables.
' Saving an update on a single-bin warehouse also moves existing batch-bin stock to the new bin
' through pairs of stock transactions. An instance serves as an AdvancedTextBox lookup, filtered
' by the values given to its constructor. Errors go to the connection's handler, and methods
' return False, zero, empty collections or default objects instead of throwing.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports System.Linq

''' <summary>
''' Every data method is Shared and needs no instance. An instance exists only to implement
''' iGetDetails, and its three fields are the filter state that GetDetails reads.
''' </summary>
Public Class clsProductWarehouse
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Chooses the extra product-flag condition that GetDetails adds to Code and Description
    ''' searches. A value with no matching Case adds no condition, and ID searches ignore it.
    ''' </summary>
    Private _eProdSearchType As eProdSearchType
    ''' <summary>
    ''' A nonzero value limits GetDetails results to products whose CustomerID is 0, this value or
    ''' _lParentID. Zero switches that limit off completely.
    ''' </summary>
    Private _lCustomerID As Int64
    ''' <summary>
    ''' Read only inside the customer filter, so it has no effect while _lCustomerID is zero.
    ''' </summary>
    Private _lParentID As Int64

    ''' <summary>
    ''' Only stores the lookup filters and does no database work. Built with just the search type,
    ''' both IDs are zero and no customer filter is applied.
    ''' </summary>
    Sub New(eProdSearchType As eProdSearchType, Optional ByVal lCustomerID As Int64 = 0, Optional ByVal lParentID As Int64 = 0)
        _eProdSearchType = eProdSearchType
        _lCustomerID = lCustomerID
        _lParentID = lParentID
    End Sub

    ''' <summary>
    ''' Maps row lRow of the first table onto a new object. An empty dataset or a reported error
    ''' returns the object with no columns read, so ID keeps its default, which callers such as
    ''' IsValidProductInProdWH and GetProdWHID treat as not found.
    ''' </summary>
    Public Shared Function Populate_WMS_ProdWH(ByVal typConnection As clsConnectionVars, ByVal dtsDataset As DataSet, Optional ByVal lRow As Int64 = 0) As cls_WMS_ProdWH
        Dim typWMS_ProdWH As cls_WMS_ProdWH = New cls_WMS_ProdWH

        Try
            Dim dcConnector As DBConnector.iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler

            ' DatasetIsEmpty has three outcomes. Error is reported, True (no rows) maps nothing,
            ' and any other result reads the row.
            Select Case dcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, dcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Nothing to map here. The blank object is still returned to the caller.
                Case DBConnector.TrueFalseErrorType.True

                Case Else
                    ' Only the four date columns are checked for DBNull. Every other column is
                    ' assigned as read, so a NULL in one of them raises an exception, and the
                    ' fields after it stay unset.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typWMS_ProdWH.ID = .Item("ID")
                        typWMS_ProdWH.PrincipalID = .Item("PrincipalID")
                        typWMS_ProdWH.ProductID = .Item("ProductID")
                        typWMS_ProdWH.WarehouseID = .Item("WarehouseID")
                        typWMS_ProdWH.SOHQty = .Item("SOHQty")
                        typWMS_ProdWH.CommittedQty = .Item("CommittedQty")
                        typWMS_ProdWH.MFGCommittedQty = .Item("MFGCommittedQty")
                        typWMS_ProdWH.FcstCommittedQty = .Item("FcstCommittedQty")
                        typWMS_ProdWH.OnOrderQty = .Item("OnOrderQty")
                        typWMS_ProdWH.MFGOnOrderQty = .Item("MFGOnOrderQty")
                        typWMS_ProdWH.FcstOnOrderQty = .Item("FcstOnOrderQty")
                        typWMS_ProdWH.InTransitQty = .Item("InTransitQty")
                        typWMS_ProdWH.MinStockLevel = .Item("MinStockLevel")
                        typWMS_ProdWH.MinStockLevelDays = .Item("MinStockLevelDays")
                        typWMS_ProdWH.MaxStockLevel = .Item("MaxStockLevel")
                        ' A NULL date is skipped, so the property keeps the default value of the
                        ' new object.
                        If Not IsDBNull(.Item("DateCreated")) Then typWMS_ProdWH.DateCreated = .Item("DateCreated")
                        If Not IsDBNull(.Item("DateLastMovement")) Then typWMS_ProdWH.DateLastMovement = .Item("DateLastMovement")
                        If Not IsDBNull(.Item("DateLastStocktake")) Then typWMS_ProdWH.DateLastStocktake = .Item("DateLastStocktake")
                        typWMS_ProdWH.MinOrderQty = .Item("MinOrderQty")
                        typWMS_ProdWH.OrderMultiple = .Item("OrderMultiple")
                        typWMS_ProdWH.LeadTime = .Item("LeadTime")
                        typWMS_ProdWH.Active = .Item("Active")
                        typWMS_ProdWH.BinMinCapacity = .Item("BinMinCapacity")
                        typWMS_ProdWH.UseDefaultBinOnly = .Item("UseDefaultBinOnly")
                        If Not IsDBNull(.Item("LastUpdated")) Then typWMS_ProdWH.LastUpdated = .Item("LastUpdated")
                        typWMS_ProdWH.BinLocationID = .Item("BinLocationID")
                        typWMS_ProdWH.WIPQty = .Item("WIPQty")
                        typWMS_ProdWH.StocktakeQty = .Item("StocktakeQty")
                        typWMS_ProdWH.ReceiptBinLocationID = .Item("ReceiptBinLocationID")
                        typWMS_ProdWH.GradedSOHQty = .Item("GradedSOHQty")
                        typWMS_ProdWH.ReservedQty = .Item("ReservedQty")
                        typWMS_ProdWH.GradedReservedQty = .Item("GradedReservedQty")
                        typWMS_ProdWH.BinStorageType = .Item("BinStorageType")
                        typWMS_ProdWH.FcstAvgDailyUseMFG = .Item("FcstAvgDailyUseMFG")
                        typWMS_ProdWH.FcstAvgDailyUseSales = .Item("FcstAvgDailyUseSales")
                        typWMS_ProdWH.CycleCountCategoryID = .Item("CycleCountCategoryID")
                        ' Remember the original Bin Location, so we can update ProdWHBatchBin if necessary.
                        typWMS_ProdWH._OrigBinLocationID = typWMS_ProdWH.BinLocationID
                    End With
            End Select

        Catch ex As Exception
            ' The method still returns the object as far as it was filled before the exception, so
            ' callers get a partial record, not Nothing.
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_ProdWH
    End Function

    ''' <summary>
    ''' Builds an unsaved record from a stock transaction: the three key fields, plus the
    ''' transaction's Qty as SOHQty. ID is not set, and every other counter and setting keeps its
    ''' default.
    ''' </summary>
    Public Shared Function Populate_WMS_ProdWH(ByVal typStockTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWH
        Dim typWMS_ProdWH As New cls_WMS_ProdWH
        Try
            typWMS_ProdWH.PrincipalID = typStockTransaction.PrincipalID
            typWMS_ProdWH.ProductID = typStockTransaction.ProductID
            typWMS_ProdWH.WarehouseID = typStockTransaction.WarehouseID
            typWMS_ProdWH.SOHQty = typStockTransaction.Qty
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_ProdWH
    End Function

    ''' <summary>
    ''' Fills only the warehouse code and description display fields, in place on the passed object.
    ''' The warehouse is read by the object's WarehouseID, so that ID must be set before the call.
    ''' </summary>
    Public Shared Sub PopulateWarehouse(ByVal typProductWarehouse As cls_WMS_ProdWH, ByVal typConnection As clsConnectionVars)
        Dim sSQL As String = ""
        Dim dtsDataSet As DataSet
        Dim typWarehouse As cls_WMS_Warehouse

        Try
            ' The two False flags go straight through to clsWarehouse. The same pair of flags is
            ' then passed again to Populate_WMS_Warehouse.
            sSQL = clsWarehouse.GetSQL_WMS_Warehouse(typConnection, "WHERE ID = " & typProductWarehouse.WarehouseID, False, False)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            typWarehouse = clsWarehouse.Populate_WMS_Warehouse(typConnection, dtsDataSet, 0, False)
            typProductWarehouse._WarehouseCode = typWarehouse.Code
            typProductWarehouse._WarehouseDescription = typWarehouse.Description
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Needs two lookups in a fixed order: the principal by PrincipalID, then the debtor by that
    ''' principal's CustomerID. The displayed code and description come from the debtor (DebtorNo,
    ''' DebtorName), not from the principal row itself.
    ''' </summary>
    Public Shared Sub PopulatePrincipal(ByVal typProductWarehouse As cls_WMS_ProdWH, ByVal typConnection As clsConnectionVars)
        Dim sSQL As String = ""
        Dim dtsDataSet As DataSet
        Dim typPrincipal As cls_WMS_Principal

        Try
            sSQL = clsPrincipal.GetSQL_WMS_Principal(typConnection, " WHERE ID = " & typProductWarehouse.PrincipalID)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            typPrincipal = clsPrincipal.Populate_WMS_Principal(typConnection, dtsDataSet, 0)

            ' This uses the CustomerID read by the query above, so the principal must be loaded
            ' first. If the principal was not found, it runs with whatever CustomerID the empty
            ' principal holds.
            sSQL = clsDebtor.GetSQL_Debtor(" WHERE ID = " & typPrincipal.CustomerID, typConnection, False)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            typPrincipal.Customer = clsDebtor.Populate_Debtor(dtsDataSet, typConnection, 0, False)

            typProductWarehouse._PrincipalCode = typPrincipal.Customer.DebtorNo
            typProductWarehouse._PrincipalDescription = typPrincipal.Customer.DebtorName
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the product by ProductID and copies its Code and LongDescription into the display
    ''' fields, changing the passed object in place.
    ''' </summary>
    Public Shared Sub PopulateProduct(ByVal typProductWarehouse As cls_WMS_ProdWH, ByVal typConnection As clsConnectionVars)
        Dim sSQL As String = ""
        Dim typProduct As cls_Product
        Dim dtsDataSet As DataSet

        Try
            sSQL = clsProduct.GetSQL_Product(typConnection, "WHERE ID = " & typProductWarehouse.ProductID, False)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            typProduct = clsProduct.Populate_Product(typConnection, dtsDataSet, 0, False)
            typProductWarehouse._ProductCode = typProduct.Code
            typProductWarehouse._ProductDescription = typProduct.LongDescription

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>Updates an existing WMS_ProdWH</summary>
    Public Shared Function UpdateWMS_ProdWH(ByVal typWMS_ProdWH As cls_WMS_ProdWH, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' Returns bOK. The row UPDATE and the bin-range SQL run as one batch, then a single-bin
        ' bin change moves stock. With bWithinTxn False this method begins and ends its own
        ' transaction. With True, the caller owns it and must commit or roll back from the result.
        ' lUOMID stays 0 unless the unit lookup below finds a row.
        Dim lUOMID As Int64, bOK As Boolean = False

        Try
            Dim sSQL As String = "", sBinSQL As String = ""

            If bWithinTxn = False Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            ' The UPDATE is keyed by ID and writes settings only. The quantity counters are not in
            ' its SET list, so saving here leaves stock levels as they are in the table.
            sSQL = GetSQL_Update_WMS_ProdWH(typWMS_ProdWH, typConnection)
            sBinSQL = clsProductWarehouseBinRange.SaveProductWarehouseRanges(typWMS_ProdWH, typConnection, "")
            ' "-1" is the failure marker returned by SaveProductWarehouseRanges. In that case
            ' nothing is executed, and the False result leads to a rollback further down when this
            ' method owns the transaction.
            If sBinSQL = "-1" Then
                bOK = False
            Else
                sSQL = sSQL & sBinSQL
                ' Both statements go to the database as one batch on the open transaction, so the
                ' row and its ranges succeed or fail together.
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Stock moves only when the save worked, the warehouse is single-bin, and
            ' BinLocationID differs from _OrigBinLocationID, which is captured when the row is
            ' loaded. The first test uses And, not AndAlso, so IsWarehouseSingleBin is queried
            ' even when bOK is already False.
            If bOK And clsWarehouse.IsWarehouseSingleBin(typWMS_ProdWH.WarehouseID, typConnection) AndAlso
                typWMS_ProdWH.BinLocationID <> typWMS_ProdWH._OrigBinLocationID Then
                ' If the Bin has changed on a Single Bin Warehouse, move the stock so we keep integrity.
                sSQL = "SELECT * FROM WMS_ProdWHBatchBin WHERE ProductID = " & typWMS_ProdWH.ProductID
                ' Matches every batch-bin row with nonzero stock for this product, principal and
                ' warehouse, whatever its bin. A row already sitting in the new bin is also moved
                ' out and back in.
                sSQL &= " AND PrincipalID = " & typWMS_ProdWH.PrincipalID
                sSQL &= " AND WarehouseID = " & typWMS_ProdWH.WarehouseID
                sSQL &= " AND SOHQty <> 0 "
                Dim dtsBins As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                Dim vtyStockTransaction() As cls_WMS_StockTransaction

                ' Error sets bOK to False, so the transaction is rolled back. True means no stock
                ' to move, so control jumps to ExitUpdate with bOK still True from the update, and
                ' the transaction is committed.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBins)
                    Case DBConnector.TrueFalseErrorType.Error
                        bOK = False
                    Case DBConnector.TrueFalseErrorType.True
                        GoTo ExitUpdate
                    Case Else
                        ' Starts an empty array of length 0. Each later ReDim Preserve to the
                        ' current Length then adds exactly one slot at index Length-1.
                        ReDim vtyStockTransaction(-1)

                        ' Get the UOMID
                        sSQL = "SELECT ProdAltUOM.ID FROM ProdAltUOM "
                        ' The join keeps only the ProdAltUOM row whose UOMID equals the product's
                        ' SOH_UOMID. The ID of that row is the UOMID written on every movement,
                        ' because the quantities moved are batch-bin SOH figures.
                        sSQL &= " INNER JOIN Product ON Product.ID = ProdAltUOM.ProductID "
                        sSQL &= " AND ProdAltUOM.UOMID = Product.SOH_UOMID "
                        sSQL &= " WHERE ProdAltUOM.ProductID = @ProductID "
                        ' Unlike the other queries in this method, the product ID goes in as a
                        ' bound parameter.
                        Dim dtsUOMID As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, New Hashtable From {{"@ProductID", typWMS_ProdWH.ProductID}})
                        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsUOMID)
                            Case DBConnector.TrueFalseErrorType.Error
                                bOK = False
                            ' No matching unit row: lUOMID stays 0, and the movements are still
                            ' built with UOMID 0.
                            Case DBConnector.TrueFalseErrorType.True

                            Case Else
                                lUOMID = dtsUOMID.Tables(0).Rows(0).Item("ID")
                        End Select

                        ' Each stocked batch-bin row gives two movements. For example, rows (bin
                        ' 5, qty 10) and (bin 7, qty 3) with new bin 9 build four movements: -10
                        ' at bin 5, +10 at bin 9, -3 at bin 7 and +3 at bin 9.
                        For intX As Integer = 0 To dtsBins.Tables(0).Rows.Count - 1
                            If bOK = False Then Exit For ' If there was any error saving then exit now.
                            ReDim Preserve vtyStockTransaction(vtyStockTransaction.Length)
                            Dim typTran As New cls_WMS_StockTransaction
                            ' The array slot and typTran refer to the same object, so the With
                            ' block below fills the stored element.
                            vtyStockTransaction(vtyStockTransaction.Length - 1) = typTran
                            With typTran
                                .ProductID = typWMS_ProdWH.ProductID
                                .PrincipalID = typWMS_ProdWH.PrincipalID
                                .WarehouseID = typWMS_ProdWH.WarehouseID
                                .BinLocationID = dtsBins.Tables(0).Rows(intX).Item("BinLocationID")
                                ' ToString avoids an exception when the batch column is NULL.
                                .Serial_Batch = dtsBins.Tables(0).Rows(intX).Item("Serial_Batch").ToString
                                .GradeID = dtsBins.Tables(0).Rows(intX).Item("GradeID")
                                ' A NULL use-by or manufacture date is left unset on the movement.
                                If Not IsDBNull(dtsBins.Tables(0).Rows(intX).Item("UseByDate")) Then .UseByDate = dtsBins.Tables(0).Rows(intX).Item("UseByDate")
                                If Not IsDBNull(dtsBins.Tables(0).Rows(intX).Item("MfgDate")) Then .MfgDate = dtsBins.Tables(0).Rows(intX).Item("MfgDate")
                                ' The whole quantity in this row's bin is taken out, so its
                                ' batch-bin SOH becomes zero after the movements are applied.
                                .Qty = dtsBins.Tables(0).Rows(intX).Item("SOHQty") * -1 'Reverse the Stock Movement
                                ' TransactionDate keeps the time of day, while DocumentDate is the
                                ' date only. Date-based stock queries such as GetTotalProductStock
                                ' filter on DocumentDate.
                                .TransactionDate = Now
                                .DocumentDate = Today
                                .TransactionType = StockTransType.STOCKADJUST ' Otherwise Stock is reversed if ever deleted!
                                .UserID = typConnection.chlHandler.UserID
                                .UOMID = lUOMID
                                ' TransactionQty gets the same negated figure, since this quantity
                                ' is already in the SOH unit named by lUOMID.
                                .TransactionQty = dtsBins.Tables(0).Rows(intX).Item("SOHQty") * -1
                            End With

                            ' Now add the positive movement stock to the new BinLocationID
                            ReDim Preserve vtyStockTransaction(vtyStockTransaction.Length)
                            ' The incoming half comes from typTran through Clone. Only quantity
                            ' and bin are overwritten below, so every other field is whatever
                            ' Clone carries over from the outgoing movement.
                            vtyStockTransaction(vtyStockTransaction.Length - 1) = typTran.Clone(typConnection)
                            With vtyStockTransaction(vtyStockTransaction.Length - 1)
                                .Qty = dtsBins.Tables(0).Rows(intX).Item("SOHQty")
                                .TransactionQty = dtsBins.Tables(0).Rows(intX).Item("SOHQty")
                                .BinLocationID = typWMS_ProdWH.BinLocationID
                            End With
                        Next

                        ' The movements are recorded first. Batch-bin levels are updated only if
                        ' that insert works, and both steps run on the same transaction as the row
                        ' update.
                        bOK = clsStockTransaction.InsertStockTransactions(vtyStockTransaction.ToList, typConnection)
                        If bOK = True Then
                            bOK = clsProductWarehouseBatchBin.UpdateStockLevels(vtyStockTransaction, typConnection, True, False)
                        End If

                End Select

            End If
' Reached both by falling through and by the GoTo for the no-stock case. From here on only the
' transaction is finished.
ExitUpdate:

            If bWithinTxn = False Then
                ' Commit is tried only if every step worked. A failed commit also sets bOK to
                ' False, which leads to the rollback below.
                If bOK = True Then bOK = typConnection.dbcConnector.CommitTransaction()
                If bOK = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' An error is shown only if the connector recorded an exception. A failure
                    ' marked only by "-1" from the bin ranges rolls back without a message.
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If


        Catch ex As Exception
            ' Returns bOK as it stood when the exception was raised.
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function

    ''' <summary>Inserts a new WMS_ProdWH</summary>
    Public Shared Function InsertWMS_ProdWH(ByVal typConnection As clsConnectionVars,
                                            ByVal typWMS_ProdWH As cls_WMS_ProdWH,
                                            Optional ByVal bWithinTxn As Boolean = False,
                                            Optional ByVal bMustAdd As Boolean = False,
                                            Optional ByVal bLinkIMS_Products_To_WMS As Boolean = False) As Boolean
        ' Builds one SQL batch: declare a variable, insert the row, take its identity, add the bin
        ' ranges that use that variable, and optionally add a copy for the customer's principal.
        ' The batch runs on the caller's transaction when bWithinTxn is True, otherwise through
        ' CompleteTransaction.
        Dim bOK As Boolean = False


        Try
            Dim dcConnector As DBConnector.iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
            Dim sSQL As String = ""
            Dim sBinSQL As String = ""

            ' The variable must be declared and set right after the INSERT, before any bin-range
            ' SQL, because SaveProductWarehouseRanges writes its statements against
            ' @ProductWarehouseID, not a literal ID.
            sSQL = "DECLARE @ProductWarehouseID as Bigint " & vbNewLine
            sSQL = sSQL & GetSQL_Insert_WMS_ProdWH(typWMS_ProdWH, typConnection) & vbNewLine
            sSQL = sSQL & "SET @ProductWarehouseID = @@IDENTITY "
            sBinSQL = clsProductWarehouseBinRange.SaveProductWarehouseRanges(typWMS_ProdWH, typConnection, "@ProductWarehouseID")

            ' With bMustAdd False, a "-1" from the bin ranges aborts the insert with nothing
            ' executed. With bMustAdd True, the row is still inserted and only the ranges are left
            ' out.
            If bMustAdd = False Then
                If sBinSQL = "-1" Then
                    Return False
                Else
                    sSQL = sSQL & sBinSQL
                End If
            End If

            If bMustAdd = True AndAlso sBinSQL <> "-1" Then
                sSQL = sSQL & sBinSQL
            End If

            ' The linked copy is made only when the flag is on and the product belongs to a
            ' customer, meaning _ProductCustomerID is greater than 0.
            If bLinkIMS_Products_To_WMS AndAlso typWMS_ProdWH._ProductCustomerID > 0 Then

                'Add provided that a Customer record DOES EXIST
                Dim lCustomerPrincipalID As Int64
                Dim sCode As String = "", lProductID As Int64 = 0
                Dim typNewWMS_ProdWH As cls_WMS_ProdWH

                ' Reads .ID straight from the principal found for the customer. No principal means
                ' an ID that is not greater than 0, which skips the product lookup.
                lCustomerPrincipalID = clsPrincipal.GetPrincipal(typConnection, "WHERE CustomerID = " & typWMS_ProdWH._ProductCustomerID, True).ID
                If lCustomerPrincipalID > 0 Then
                    ' Reads the source product's code by its ID into sCode. GetProductID then
                    ' finds the product with the same code under the customer's principal.
                    Call clsCommonFunctions.GetDetail(typWMS_ProdWH.ProductID, sCode, "", AdvancedTextBox.eSearchField.ID, "Product", "Code", "LongDescription",
                         False, "", typConnection.chlHandler, "")

                    lProductID = clsProduct.GetProductID(sCode, lCustomerPrincipalID, typConnection)

                End If

                ' lProductID stays 0 when there is no principal or no product with that code under
                ' it. In that case no second row is added to the batch.
                If lProductID > 0 Then
                    ' The copy keeps the warehouse, settings and bin ranges of the source record,
                    ' and only principal and product are replaced.
                    typNewWMS_ProdWH = typWMS_ProdWH.Clone
                    typNewWMS_ProdWH.PrincipalID = lCustomerPrincipalID
                    typNewWMS_ProdWH.ProductID = lProductID

                    ' The IF NOT EXISTS guard makes the copy conditional. If a row for that
                    ' principal, product and warehouse already exists, its INSERT, identity
                    ' capture and ranges inside the BEGIN…END are all skipped.
                    sSQL = sSQL & " IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWH] WHERE PrincipalID = " & lCustomerPrincipalID & " AND ProductID = " & lProductID
                    sSQL = sSQL & " AND WarehouseID = " & typWMS_ProdWH.WarehouseID & " ) "
                    sSQL = sSQL & " BEGIN " & vbNewLine
                    sSQL = sSQL & GetSQL_Insert_WMS_ProdWH(typNewWMS_ProdWH, typConnection) & vbNewLine
                    ' Reassigning the variable points the copy's bin ranges at the copied row. The
                    ' first row's ranges were already emitted earlier in the batch with the first
                    ' identity.
                    sSQL = sSQL & "SET @ProductWarehouseID = @@IDENTITY "
                    sBinSQL = clsProductWarehouseBinRange.SaveProductWarehouseRanges(typNewWMS_ProdWH, typConnection, "@ProductWarehouseID")

                    ' Here "-1" returns False whatever bMustAdd says, and the main INSERT built
                    ' above is not executed either.
                    If sBinSQL = "-1" Then
                        Return False
                    Else
                        sSQL = sSQL & sBinSQL
                    End If
                    sSQL = sSQL & " END " & vbNewLine
                End If
            End If

            If bWithinTxn Then
                bOK = dcConnector.ExecTransaction(sSQL)
            Else
                bOK = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

            ' On failure the connector's error message is written to the log, not shown to the
            ' user.
            If bOK = False Then chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, dcConnector.GetErrorException.Message)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Inserts a row for each entry that is not already in the table and never updates existing
    ''' ones. A Nothing or empty array returns False straight away. When linking is on, a copy for
    ''' the customer's principal is added for each entry and inserted in the same batch.
    ''' </summary>
    Public Shared Function SaveProductWarehouses(ByVal typProdWHList() As cls_WMS_ProdWH, ByVal typConnection As clsConnectionVars,
                                                 Optional ByVal bWithinTransaction As Boolean = False,
                                                 Optional ByVal bLinkIMS_Products_To_WMS As Boolean = False) As Boolean
        Dim bOK As Boolean
        Try

            Dim sSQL As String = "", sCode As String = ""
            Dim lPrinciaplID As Int64, lCurrentProductID As Int64, lNewProductID As Int64
            Dim lstNewProdWH As New List(Of cls_WMS_ProdWH)

            'Validate that there is a Product Warehouse list
            If typProdWHList Is Nothing Then Return False
            If typProdWHList.Length = 0 Then Return False

            ' Only the first element is checked: PrincipalID -1 and a customer-owned product
            ' switch on linked copies for the whole array.
            If bLinkIMS_Products_To_WMS AndAlso typProdWHList(0).PrincipalID = -1 AndAlso typProdWHList(0)._ProductCustomerID > 0 Then

                For Each typWMS_ProdWH As cls_WMS_ProdWH In typProdWHList

                    ' The lookups run again only when ProductID changes from the previous entry.
                    ' For example, product IDs 10, 10, 11 cause two principal and product lookups,
                    ' so arrays grouped by product need fewer queries.
                    If lCurrentProductID = 0 OrElse lCurrentProductID <> typWMS_ProdWH.ProductID Then
                        lCurrentProductID = typWMS_ProdWH.ProductID
                        lPrinciaplID = clsPrincipal.GetPrincipal(typConnection, "WHERE CustomerID = " & typWMS_ProdWH._ProductCustomerID, True).ID
                        If lPrinciaplID > 0 Then

                            Call clsCommonFunctions.GetDetail(lCurrentProductID, sCode, "", AdvancedTextBox.eSearchField.ID, "Product", "Code", "LongDescription",
                                           False, "", typConnection.chlHandler, "")
                            lNewProductID = clsProduct.GetProductID(sCode, lPrinciaplID, typConnection)
                        End If
                    End If

                    If lNewProductID > 0 Then
                        ' The copy is what gets changed and added. The original entry in
                        ' typProdWHList is untouched, because the loop variable is only
                        ' reassigned.
                        typWMS_ProdWH = typWMS_ProdWH.Clone()
                        typWMS_ProdWH.PrincipalID = lPrinciaplID
                        typWMS_ProdWH.ProductID = lNewProductID
                        lstNewProdWH.Add(typWMS_ProdWH)
                    End If
                Next

                ' The originals go in front of the copies. For example, three originals with two
                ' copies become five entries: originals at 0–2 and copies at 3–4.
                lstNewProdWH.InsertRange(0, typProdWHList)
                typProdWHList = lstNewProdWH.ToArray

            End If

            For Each typWMSProdWH As cls_WMS_ProdWH In typProdWHList
                ' Zero is passed as lExceptID, so no row is excluded. Existence is checked against
                ' the table at the time the batch is built, before any of these inserts have run.
                If Not IsExistProductWarehouse(typWMSProdWH.WarehouseID, typWMSProdWH.PrincipalID, typWMSProdWH.ProductID, 0, typConnection) Then
                    sSQL = sSQL & GetSQL_Insert_WMS_ProdWH(typWMSProdWH, typConnection)
                End If
            Next

            If bWithinTransaction Then
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bOK = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK

    End Function

    ''' <summary>
    ''' Builds, for each entry, SQL that creates the row if it is missing and then sets its Active
    ''' flag. All statements go through CompleteTransaction as one batch. A Nothing or empty array
    ''' returns False.
    ''' </summary>
    Public Shared Function ChangeActiveStatusProdWH(ByVal typProdWH() As cls_WMS_ProdWH, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean

        Try
            Dim sSQL As String = ""

            If typProdWH Is Nothing Then Return False
            If typProdWH.Length = 0 Then Return False
            For intX As Integer = 0 To typProdWH.Length - 1
                sSQL = sSQL & GetSQL_Update_ActiveField(typProdWH(intX), typConnection)
            Next

            bOK = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK

    End Function

    ''' <summary>
    ''' Returns True only if some row in the warehouse has a positive SOHQty, so zero or negative
    ''' stock counts as none. A query error is reported and also returns False, so callers cannot
    ''' tell the two apart.
    ''' </summary>
    Public Shared Function DoesWarehouseHaveStock(ByVal lWarehouseID As Int64, ByVal typConnection As clsConnectionVars) As Boolean
        Dim dtsData As DataSet, sSQL As String
        Try

            ' TOP 1 is enough, because only the existence of a matching row matters.
            sSQL = "SELECT TOP 1 ID FROM WMS_ProdWH WHERE SOHQty > 0 AND WarehouseID = " & lWarehouseID
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case Else
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The same WHERE text is used for the existence guard and for the UPDATE. A missing row is
    ''' therefore created with default values first, and the UPDATE always finds exactly that
    ''' principal, product and warehouse.
    ''' </summary>
    Public Shared Function GetSQL_Update_ActiveField(ByVal typWMS_ProdWH As cls_WMS_ProdWH, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            Dim sCondition As String = ""

            sCondition = sCondition & " WHERE " & vbNewLine
            sCondition = sCondition & "   [PrincipalID] = " & typWMS_ProdWH.PrincipalID & " " & vbNewLine
            sCondition = sCondition & "   AND " & vbNewLine
            sCondition = sCondition & "   [ProductID] = " & typWMS_ProdWH.ProductID & " " & vbNewLine
            sCondition = sCondition & "   AND " & vbNewLine
            sCondition = sCondition & "   [WarehouseID] = " & typWMS_ProdWH.WarehouseID & vbNewLine & vbNewLine

            sSQL = sSQL & " IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWH] " & sCondition & " ) "
            sSQL = sSQL & " BEGIN " & vbNewLine
            sSQL = sSQL & GetSQL_CreateDefaultProdWH(typWMS_ProdWH.PrincipalID, typWMS_ProdWH.WarehouseID, typWMS_ProdWH.ProductID, typConnection) & vbNewLine
            sSQL = sSQL & " END " & vbNewLine & vbNewLine

            sSQL = sSQL & " UPDATE [WMS_ProdWH] " & vbNewLine
            sSQL = sSQL & " SET " & vbNewLine
            ' Any Active value other than Yes is written as No, so the column only ever gets one
            ' of those two values from here.
            If typWMS_ProdWH.Active = YesNoType.Yes Then
                sSQL = sSQL & "   [Active] = " & YesNoType.Yes
            Else
                sSQL = sSQL & "   [Active] = " & YesNoType.No
            End If
            sSQL = sSQL & "   , [LastUpdated] = getdate() " & vbNewLine
            sSQL = sSQL & sCondition

        Catch ex As Exception
            ' On an exception the returned SQL only runs LogCriticalError with the method name. A
            ' batch that includes it still runs and records the failure. The other GetSQL_
            ' builders here follow the same pattern.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    Public Shared Function GetSQL_Insert_WMS_ProdWH(ByVal typWMS_ProdWH As cls_WMS_ProdWH, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_ProdWH
                sSQL = " INSERT INTO [WMS_ProdWH] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [PrincipalID] "
                sSQL = sSQL & ", [ProductID] "
                sSQL = sSQL & ", [WarehouseID] "
                sSQL = sSQL & ", [SOHQty] "
                sSQL = sSQL & ", [CommittedQty] "
                sSQL = sSQL & ", [MFGCommittedQty] "
                sSQL = sSQL & ", [FcstCommittedQty] "
                sSQL = sSQL & ", [OnOrderQty] "
                sSQL = sSQL & ", [MFGOnOrderQty] "
                sSQL = sSQL & ", [FcstOnOrderQty] "
                sSQL = sSQL & ", [InTransitQty] "
                sSQL = sSQL & ", [MinStockLevel] "
                sSQL = sSQL & ", [MinStockLevelDays] "
                sSQL = sSQL & ", [MaxStockLevel] "
                sSQL = sSQL & ", [DateCreated] "
                sSQL = sSQL & ", [DateLastMovement] "
                sSQL = sSQL & ", [DateLastStocktake] "
                sSQL = sSQL & ", [MinOrderQty] "
                sSQL = sSQL & ", [OrderMultiple] "
                sSQL = sSQL & ", [LeadTime] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [BinMinCapacity] "
                sSQL = sSQL & ", [UseDefaultBinOnly] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [BinLocationID] "
                sSQL = sSQL & ", [WIPQty] "
                sSQL = sSQL & ", [StocktakeQty] "
                sSQL = sSQL & ", [ReceiptBinLocationID] "
                sSQL = sSQL & ", [GradedSOHQty]"
                sSQL = sSQL & ", [ReservedQty] "
                sSQL = sSQL & ", [GradedReservedQty] "
                sSQL = sSQL & ", [BinStorageType] "
                sSQL = sSQL & ", [FcstAvgDailyUseMFG] "
                sSQL = sSQL & ", [FcstAvgDailyUseSales] "
                sSQL = sSQL & ", [CycleCountCategoryID] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .PrincipalID
                sSQL = sSQL & ", " & .ProductID
                sSQL = sSQL & ", " & .WarehouseID
                sSQL = sSQL & ", " & .SOHQty
                sSQL = sSQL & ", " & .CommittedQty
                sSQL = sSQL & ", " & .MFGCommittedQty
                sSQL = sSQL & ", " & .FcstCommittedQty
                sSQL = sSQL & ", " & .OnOrderQty
                sSQL = sSQL & ", " & .MFGOnOrderQty
                sSQL = sSQL & ", " & .FcstOnOrderQty
                sSQL = sSQL & ", " & .InTransitQty
                sSQL = sSQL & ", " & .MinStockLevel
                sSQL = sSQL & ", " & .MinStockLevelDays
                sSQL = sSQL & ", " & .MaxStockLevel
                ' DateCreated always takes the server's current time, and the object's own
                ' DateCreated is ignored.
                sSQL = sSQL & ", GetDate() "
                ' Dates are formatted by the connector's Date2SQL, not by string concatenation.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateLastMovement)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateLastStocktake)
                sSQL = sSQL & ", " & .MinOrderQty
                sSQL = sSQL & ", " & .OrderMultiple
                sSQL = sSQL & ", " & .LeadTime
                sSQL = sSQL & ", " & .Active
                sSQL = sSQL & ", " & .BinMinCapacity
                sSQL = sSQL & ", " & .UseDefaultBinOnly
                ' LastUpdated is likewise set by the server, which is why CreateProductWarehouse
                ' setting it has no effect on the stored value.
                sSQL = sSQL & ", GetDate() "
                sSQL = sSQL & ", " & .BinLocationID
                sSQL = sSQL & ", " & .WIPQty
                sSQL = sSQL & ", " & .StocktakeQty
                sSQL = sSQL & ", " & .ReceiptBinLocationID
                sSQL = sSQL & ", " & .GradedSOHQty
                sSQL = sSQL & ", " & .ReservedQty
                sSQL = sSQL & ", " & .GradedReservedQty
                sSQL = sSQL & ", " & .BinStorageType
                sSQL = sSQL & ", " & .FcstAvgDailyUseMFG
                sSQL = sSQL & ", " & .FcstAvgDailyUseSales
                sSQL = sSQL & ", " & .CycleCountCategoryID
                sSQL = sSQL & " ) "

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Writes the keys and the settings, keyed by ID. SOH, committed, on-order, in-transit, WIP,
    ''' stocktake, graded, reserved, DateCreated and CycleCountCategoryID are not in the SET list,
    ''' so a stale object cannot overwrite their current values.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ProdWH(ByVal typWMS_ProdWH As cls_WMS_ProdWH, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_ProdWH
                sSQL = " UPDATE [WMS_ProdWH] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [PrincipalID] = " & .PrincipalID
                sSQL = sSQL & ", [ProductID] = " & .ProductID
                sSQL = sSQL & ", [WarehouseID] = " & .WarehouseID
                sSQL = sSQL & ", [MinStockLevel] = " & .MinStockLevel
                sSQL = sSQL & ", [MinStockLevelDays] = " & .MinStockLevelDays
                sSQL = sSQL & ", [MaxStockLevel] = " & .MaxStockLevel
                sSQL = sSQL & ", [DateLastMovement] = " & typConnection.dbcConnector.Date2SQL(.DateLastMovement)
                sSQL = sSQL & ", [DateLastStocktake] = " & typConnection.dbcConnector.Date2SQL(.DateLastStocktake)
                sSQL = sSQL & ", [MinOrderQty] = " & .MinOrderQty
                sSQL = sSQL & ", [OrderMultiple] = " & .OrderMultiple
                sSQL = sSQL & ", [LeadTime] = " & .LeadTime
                sSQL = sSQL & ", [Active] = " & .Active
                sSQL = sSQL & ", [BinMinCapacity] = " & .BinMinCapacity
                sSQL = sSQL & ", [UseDefaultBinOnly] = " & .UseDefaultBinOnly
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [BinLocationID] = " & .BinLocationID
                sSQL = sSQL & ", [ReceiptBinLocationID] = " & .ReceiptBinLocationID
                sSQL = sSQL & ", [BinStorageType]  = " & .BinStorageType
                sSQL = sSQL & ", [FcstAvgDailyUseMFG]  = " & .FcstAvgDailyUseMFG
                sSQL = sSQL & ", [FcstAvgDailyUseSales]  = " & .FcstAvgDailyUseSales
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Produces an INSERT in which only principal, warehouse and product are set. Every other
    ''' column takes the default of a new cls_WMS_ProdWH, apart from the dates
    ''' GetSQL_Insert_WMS_ProdWH fills with GetDate().
    ''' </summary>
    Public Shared Function GetSQL_CreateDefaultProdWH(ByVal typTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = GetSQL_Insert_WMS_ProdWH(New cls_WMS_ProdWH With {.PrincipalID = typTransaction.PrincipalID,
                                                                     .WarehouseID = typTransaction.WarehouseID,
                                                                     .ProductID = typTransaction.ProductID}, typConnection)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Same default INSERT built from plain IDs. The update builders in this class wrap it in IF
    ''' NOT EXISTS, so it runs only when the row is missing.
    ''' </summary>
    Public Shared Function GetSQL_CreateDefaultProdWH(ByVal lPrincipalID As Int64, ByVal lWarehouseID As Int64, ByVal lProductID As Int64, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = GetSQL_Insert_WMS_ProdWH(New cls_WMS_ProdWH With {.PrincipalID = lPrincipalID,
                                                                     .WarehouseID = lWarehouseID,
                                                                     .ProductID = lProductID}, typConnection)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''bIsForecast being indicator that to update OnOrderQty or FcstOnOrderQty
    Public Shared Function GetSQL_Update_OnOrderField(ByVal lPrincipalID As Int64, ByVal lWarehouseID As Int64,
                                                      ByVal lProductID As Int64, ByVal dQty As Double,
                                                      ByVal bIsForecast As Boolean, ByVal typConnection As clsConnectionVars,
                                                      Optional ByVal bIncrease As Boolean = True) As String

        ' First creates a missing row, then moves OnOrderQty or, when bIsForecast is True,
        ' FcstOnOrderQty by dQty. For example, dQty 5 with bIncrease False gives "[OnOrderQty] =
        ' [OnOrderQty] - 5".
        Dim sSQL As String = ""

        Try
            Dim sCondition As String = ""

            sCondition = sCondition & " WHERE " & vbNewLine
            sCondition = sCondition & "   [PrincipalID] = " & lPrincipalID & " " & vbNewLine
            sCondition = sCondition & "   AND " & vbNewLine
            sCondition = sCondition & "   [ProductID] = " & lProductID & " " & vbNewLine
            sCondition = sCondition & "   AND " & vbNewLine
            sCondition = sCondition & "   [WarehouseID] = " & lWarehouseID & vbNewLine & vbNewLine

            sSQL = sSQL & " IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWH] " & sCondition & " ) "
            sSQL = sSQL & " BEGIN " & vbNewLine
            sSQL = sSQL & GetSQL_CreateDefaultProdWH(lPrincipalID, lWarehouseID, lProductID, typConnection) & vbNewLine
            sSQL = sSQL & " END " & vbNewLine & vbNewLine

            sSQL = sSQL & " UPDATE [WMS_ProdWH] " & vbNewLine
            sSQL = sSQL & " SET " & vbNewLine
            If bIsForecast Then ''This is generated from Forecasts
                sSQL = sSQL & " [FcstOnOrderQty] = [FcstOnOrderQty] "
            Else
                sSQL = sSQL & " [OnOrderQty] = [OnOrderQty] "
            End If

            ' The sign comes from bIncrease, not from dQty, so callers pass a positive quantity
            ' and choose the direction with the flag.
            If bIncrease Then
                sSQL = sSQL & "+ " & dQty & " " & vbNewLine
            Else
                sSQL = sSQL & "- " & dQty & " " & vbNewLine
            End If

            sSQL = sSQL & "   , [LastUpdated] = getdate() " & vbNewLine
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Same create-then-adjust pattern as GetSQL_Update_OnOrderField, but only for InTransitQty.
    ''' bIncrease picks + or - ahead of dQty.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInTransitField(ByVal lPrincipalID As Int64, ByVal lWarehouseID As Int64,
                                                    ByVal lProductID As Int64, ByVal dQty As Double, ByVal typConnection As clsConnectionVars,
                                                    Optional ByVal bIncrease As Boolean = True) As String
        Dim sSQL As String = ""

        Try
            Dim sCondition As String = ""

            sCondition = sCondition & " WHERE " & vbNewLine
            sCondition = sCondition & "   [PrincipalID] = " & lPrincipalID & " " & vbNewLine
            sCondition = sCondition & "   AND " & vbNewLine
            sCondition = sCondition & "   [ProductID] = " & lProductID & " " & vbNewLine
            sCondition = sCondition & "   AND " & vbNewLine
            sCondition = sCondition & "   [WarehouseID] = " & lWarehouseID & vbNewLine & vbNewLine

            sSQL = sSQL & " IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWH] " & sCondition & " ) "
            sSQL = sSQL & " BEGIN " & vbNewLine
            sSQL = sSQL & GetSQL_CreateDefaultProdWH(lPrincipalID, lWarehouseID, lProductID, typConnection) & vbNewLine
            sSQL = sSQL & " END " & vbNewLine & vbNewLine

            sSQL = sSQL & " UPDATE [WMS_ProdWH] " & vbNewLine
            sSQL = sSQL & " SET " & vbNewLine
            sSQL = sSQL & " [InTransitQty] = [InTransitQty] "
            If bIncrease Then
                sSQL = sSQL & "+ " & dQty & " " & vbNewLine
            Else
                sSQL = sSQL & "- " & dQty & " " & vbNewLine
            End If

            sSQL = sSQL & "   , [LastUpdated] = getdate() " & vbNewLine
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Applies one stock transaction's signed Qty to the row, creating the row first if needed. A
    ''' Qty of -4 renders as "+ -4", which subtracts. LastUpdated is always refreshed.
    ''' </summary>
    Public Shared Function GetSQL_Update_SOHField(ByVal typTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            Dim sCondition As String = ""

            sCondition = sCondition & " WHERE " & vbNewLine
            sCondition = sCondition & "   [PrincipalID] = " & typTransaction.PrincipalID & " " & vbNewLine
            sCondition = sCondition & "   AND " & vbNewLine
            sCondition = sCondition & "   [ProductID] = " & typTransaction.ProductID & " " & vbNewLine
            sCondition = sCondition & "   AND " & vbNewLine
            sCondition = sCondition & "   [WarehouseID] = " & typTransaction.WarehouseID & vbNewLine & vbNewLine

            sSQL = sSQL & " IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWH] " & sCondition & " ) "
            sSQL = sSQL & " BEGIN " & vbNewLine
            sSQL = sSQL & GetSQL_CreateDefaultProdWH(typTransaction, typConnection) & vbNewLine
            sSQL = sSQL & " END " & vbNewLine & vbNewLine

            sSQL = sSQL & " UPDATE [WMS_ProdWH] " & vbNewLine
            sSQL = sSQL & " SET " & vbNewLine
            ' _IsWIPLocation sends the quantity to WIPQty instead of SOHQty. For example, a WIP
            ' movement of 6 raises WIPQty by 6 and leaves SOHQty alone.
            If typTransaction._IsWIPLocation = False Then 'This is generated from Warehouse Transactions
                sSQL = sSQL & "   [SOHQty] = [SOHQty] + " & typTransaction.Qty & " " & vbNewLine
            Else 'This is generated from WIP Transactions
                sSQL = sSQL & "   [WIPQty] = [WIPQty] + " & typTransaction.Qty & " " & vbNewLine
            End If
            sSQL = sSQL & "   , [LastUpdated] = getdate() " & vbNewLine
            '-----------------------------
            'Only if graded
            '-----------------------------
            If typTransaction.GradeID > 0 Then sSQL = sSQL & "   , [GradedSOHQty] = [GradedSOHQty] + " & typTransaction.Qty

            ' Only these four issue types, and only with a negative Qty, stamp DateLastMovement. A
            ' despatch of -3 sets it to the TransactionDate, while a return of +3 leaves it alone.
            Select Case typTransaction.TransactionType
                Case StockTransType.STOCKDESPATCH, StockTransType.RMJOB, StockTransType.MFGJOBISSUE, StockTransType.BATCHCARDISSUE
                    If typTransaction.Qty < 0 Then
                        ' Only for Issues - Not Return-Issues (ie will be a positive qty)
                        sSQL = sSQL & " , [DateLastMovement] = " & typConnection.dbcConnector.Date2SQL(typTransaction.TransactionDate) & vbNewLine
                    End If

            End Select
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' The column names match what Populate_WMS_ProdWH reads, so both must change together.
    ''' sCondition is appended as given, so it must start with WHERE, or be left out to select every
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ProdWH(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [PrincipalID] "
            sSQL = sSQL & ", [ProductID] "
            sSQL = sSQL & ", [WarehouseID] "
            sSQL = sSQL & ", [SOHQty] "
            sSQL = sSQL & ", [CommittedQty] "
            sSQL = sSQL & ", [MFGCommittedQty] "
            sSQL = sSQL & ", [FcstCommittedQty] "
            sSQL = sSQL & ", [OnOrderQty] "
            sSQL = sSQL & ", [MFGOnOrderQty] "
            sSQL = sSQL & ", [FcstOnOrderQty] "
            sSQL = sSQL & ", [InTransitQty] "
            sSQL = sSQL & ", [MinStockLevel] "
            sSQL = sSQL & ", [MinStockLevelDays] "
            sSQL = sSQL & ", [MaxStockLevel] "
            sSQL = sSQL & ", [DateCreated] "
            sSQL = sSQL & ", [DateLastMovement] "
            sSQL = sSQL & ", [DateLastStocktake] "
            sSQL = sSQL & ", [MinOrderQty] "
            sSQL = sSQL & ", [OrderMultiple] "
            sSQL = sSQL & ", [LeadTime] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [BinMinCapacity] "
            sSQL = sSQL & ", [UseDefaultBinOnly] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [BinLocationID] "
            sSQL = sSQL & ", [WIPQty] "
            sSQL = sSQL & ", [StocktakeQty] "
            sSQL = sSQL & ", [ReceiptBinLocationID] "
            sSQL = sSQL & ", [GradedSOHQty]"
            sSQL = sSQL & ", [ReservedQty] "
            sSQL = sSQL & ", [GradedReservedQty] "
            sSQL = sSQL & ", [BinStorageType] "
            sSQL = sSQL & ", [FcstAvgDailyUseMFG] "
            sSQL = sSQL & ", [FcstAvgDailyUseSales] "
            sSQL = sSQL & ", [CycleCountCategoryID] "
            sSQL = sSQL & " FROM [WMS_ProdWH] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Deletes by ID only.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ProdWH(ByVal typWMS_ProdWH As cls_WMS_ProdWH, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [WMS_ProdWH] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typWMS_ProdWH.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Lists active warehouses with their code and description in the current language, through a
    ''' LEFT JOIN on the ML table. The constant zero or blank columns give each row setting fields
    ''' without reading any WMS_ProdWH data.
    ''' </summary>
    Private Shared Function GetSQL_WarehousesGrid(ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = "SELECT "
            sSQL = sSQL & "  WMS_Warehouse.ID AS WarehouseID "
            sSQL = sSQL & ", WMS_Warehouse.SingleBinProduct "
            sSQL = sSQL & ", WMS_Warehouse.RequireDefaultBin "
            sSQL = sSQL & ", CAST(0 AS Int) AS [Select] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_Warehouse", "WMS_Warehouse_ML", "WarehouseCode")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_Warehouse", "WMS_Warehouse_ML", "WarehouseDesc")
            sSQL = sSQL & ", CAST(0 AS Decimal(18,6))  AS MaxStockLevel "
            sSQL = sSQL & ", CAST(0 AS Decimal(18,6))  AS MinStockLevel "
            sSQL = sSQL & ", CAST(0 AS Decimal(18,6))  AS MinOrderQty "
            sSQL = sSQL & ", CAST(0 AS Decimal(18,6))  AS OrderMultiple "
            sSQL = sSQL & ", CAST(0 AS Int) AS LeadTime "
            sSQL = sSQL & ", CAST(0 AS Bigint) AS  BinLocationID "
            sSQL = sSQL & ", '' AS BinLocationCode "
            sSQL = sSQL & " FROM WMS_Warehouse "
            sSQL = sSQL & " LEFT JOIN WMS_Warehouse_ML ON (WMS_Warehouse_ML.WMS_WarehouseID = WMS_Warehouse.ID "
            sSQL = sSQL & " AND WMS_Warehouse_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            sSQL = sSQL & " WHERE WMS_Warehouse.Active = " & YesNoType.Yes
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns an ArrayList of boxed WarehouseIDs, one per row for the product across all
    ''' principals, so a warehouse can appear more than once. No rows or an error returns an empty
    ''' list.
    ''' </summary>
    Public Shared Function GetProductWarehouse(ByVal lProductID As Int64, ByVal typConnection As clsConnectionVars) As ArrayList
        Dim typProdWH As New cls_WMS_ProdWH
        Dim typWarehouse As New cls_WMS_Warehouse
        Dim arrlWarehouseList As New ArrayList

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_WMS_ProdWH(typConnection, " WHERE [ProductID] = " & lProductID)
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.True
                    arrlWarehouseList.Clear()
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    For intX As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                        ' Each row is fully mapped even though only WarehouseID is kept.
                        typProdWH = Populate_WMS_ProdWH(typConnection, dtsData, intX)
                        arrlWarehouseList.Add(typProdWH.WarehouseID)
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return arrlWarehouseList

    End Function


    ''' <summary>
    ''' Builds an ID condition and hands it to the string overload, passing bHeaderOnly through.
    ''' </summary>
    Public Shared Function GetWMS_ProdWH(ByVal typConnection As clsConnectionVars, ByVal lWMS_ProdWHID As Int64, Optional ByVal bHeaderOnly As Boolean = False) As cls_WMS_ProdWH
        Dim typWMS_ProdWH As New cls_WMS_ProdWH
        Try
            typWMS_ProdWH = GetWMS_ProdWH(typConnection, " WHERE " & "[ID] = " & lWMS_ProdWHID, bHeaderOnly)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_ProdWH
    End Function

    ''' <summary>Function returns a WMS_ProdWH.</summary>
    Public Shared Function GetWMS_ProdWH(ByVal typConnection As clsConnectionVars, ByVal sSearchClause As String, Optional ByVal bHeaderOnly As Boolean = False) As cls_WMS_ProdWH
        ' Maps only the first row returned, so a condition matching several rows yields one of
        ' them and no match yields a default object. Unless bHeaderOnly is set, three more lookups
        ' follow, each running its own queries on the object's IDs.
        Dim typWMS_ProdWH As New cls_WMS_ProdWH

        Try
            Dim dcConnector As DBConnector.iDatabaseInterface = typConnection.dbcConnector
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_ProdWH(typConnection, sSearchClause)

            Dim dtsData As DataSet = dcConnector.GetDataSet(sSQL)
            typWMS_ProdWH = Populate_WMS_ProdWH(typConnection, dtsData, 0)

            If bHeaderOnly = False Then
                PopulatePrincipal(typWMS_ProdWH, typConnection)
                PopulateWarehouse(typWMS_ProdWH, typConnection)
                PopulateProduct(typWMS_ProdWH, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_ProdWH
    End Function

    ''' <summary>
    ''' Retrieves the product-warehouse record for the passed warehouse, principal and product.
    ''' </summary>
    ''' <param name="lWarehouseID">Warehouse id.</param>
    ''' <param name="lPrincipalID"></param>
    ''' <param name="lProductID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>The WMS_ProdWH record (header only).</returns>
    Public Shared Function GetWMS_ProdWH(ByVal lWarehouseID As Int64, ByVal lPrincipalID As Int64,
                                         ByVal lProductID As Int64, ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWH
        ' Finds the row for one warehouse, principal and product and skips the display lookups. No
        ' match returns a default object whose ID is 0.
        Dim sSQL As String
        Dim typWMS_ProdWH As New cls_WMS_ProdWH

        Try

            sSQL = " WHERE "
            sSQL = sSQL & " WarehouseID = " & lWarehouseID
            sSQL = sSQL & " AND "
            sSQL = sSQL & " PrincipalID = " & lPrincipalID
            sSQL = sSQL & " AND "
            sSQL = sSQL & " ProductID = " & lProductID

            typWMS_ProdWH = GetWMS_ProdWH(typConnection, sSQL, True)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_ProdWH

    End Function


    ''' <summary>
    ''' Every warehouse with at least one row, whatever the product or stock level, each listed
    ''' once.
    ''' </summary>
    Public Shared Function GetDistinctWarehouseList(ByVal typConnection As clsConnectionVars) As List(Of Int64)
        Dim sSQL As String, tblWarehouses As DataTable
        Dim lstWarehouses As New List(Of Int64)

        Try

            sSQL = "SELECT DISTINCT WarehouseID FROM WMS_ProdWH"
            tblWarehouses = typConnection.dbcConnector.GetDataSet(sSQL).Tables(0)

            For Each dtrRow As DataRow In tblWarehouses.Rows
                lstWarehouses.Add(dtrRow("WarehouseID"))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstWarehouses

    End Function

    ''' <summary>
    ''' Sums graded stock (GradeID &gt; 0) in the batch bins across all principals. No rows or a
    ''' NULL SUM leaves the Nothing assigned above, which is 0 for a Decimal.
    ''' </summary>
    Public Shared Function getGradedQty(ByVal lWarehouseID As Int64, ByVal lProductID As Int64, ByVal typConnection As clsConnectionVars) As Decimal
        Dim sSQL As String
        getGradedQty = Nothing
        Try
            Dim dtsData As DataSet

            sSQL = ""
            sSQL = " SELECT SUM(SOHQty) FROM WMS_ProdWHBatchBin  "
            sSQL = sSQL & " WHERE WarehouseID = " & lWarehouseID
            sSQL = sSQL & " AND ProductID = " & lProductID
            sSQL = sSQL & " AND GradeID > 0 "

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True

                Case Else
                    If IsDBNull(dtsData.Tables(0).Rows(0).Item(0)) = False Then getGradedQty = dtsData.Tables(0).Rows(0).Item(0)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Available means SOH minus committed, summed over all principals' rows. For example, (SOH 10,
    ''' committed 4) and (SOH 5, committed 7) give 6 + (-2) = 4, and the result can be negative. A
    ''' missing row or an error returns 0.
    ''' </summary>
    Public Shared Function getWHAvailableQty(ByVal lWarehouseID As Int64, ByVal lProductID As Int64, ByVal typConnection As clsConnectionVars) As Decimal
        Dim sSQL As String
        getWHAvailableQty = Nothing
        Try
            Dim dtsData As DataSet

            sSQL = ""
            sSQL = " SELECT SUM(SOHQty - CommittedQty) FROM WMS_ProdWH  "
            sSQL = sSQL & " WHERE ProductID = " & lProductID
            sSQL = sSQL & " AND WarehouseID = " & lWarehouseID

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True

                Case Else
                    If IsDBNull(dtsData.Tables(0).Rows(0).Item(0)) = False Then getWHAvailableQty = dtsData.Tables(0).Rows(0).Item(0)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gives one total per product: SOH plus WIP over all warehouses. lstProductID must hold at
    ''' least one ID, because it is joined into IN lists.
    ''' </summary>
    Public Shared Function GetTotalProductStock(ByVal lstProductID As List(Of Long), ByVal typConnection As clsConnectionVars, ByVal dteStockDate As Date) As Dictionary(Of Int64, Decimal)
        Dim sSQL As String
        Dim dicProductStock As New Dictionary(Of Int64, Decimal)
        Try
            Dim dtsData As DataSet

            sSQL = ""
            sSQL = "SELECT SUM(WMS_ProdWH.SOHQty) + SUM(WMS_ProdWH.WIPQty) "
            ' For a date other than today, movements with a DocumentDate after dteStockDate are
            ' subtracted to rebuild the past level. For example, 100 on hand with +30 posted since
            ' gives 70. Movements dated on dteStockDate count as already included.
            If dteStockDate.Date <> Today Then
                sSQL &= " - ISNULL(SUM(Trans.TotalQty), 0) "
            End If
            sSQL &= "AS SOHQty "
            sSQL &= ", WMS_ProdWH.ProductID AS ProductID"
            sSQL = sSQL & " FROM WMS_ProdWH "
            If dteStockDate.Date <> Today Then
                sSQL &= " LEFT JOIN (" & vbNewLine
                sSQL &= "     SELECT SUM(Qty) AS TotalQty, ProductID, WarehouseID FROM WMS_StockTransaction WHERE ProductID IN (" & String.Join(",", lstProductID)
                sSQL &= ") AND DocumentDate > " & typConnection.dbcConnector.Date2SQL(dteStockDate) & vbNewLine
                sSQL &= "     GROUP BY ProductID, WarehouseID" & vbNewLine
                sSQL &= " ) AS Trans ON Trans.ProductID = WMS_ProdwH.ProductID AND Trans.WarehouseID = WMS_ProdWH.WarehouseID " & vbNewLine
            End If
            sSQL &= " WHERE WMS_ProdWH.ProductID IN( " & String.Join(",", lstProductID) & ") "
            sSQL &= " GROUP BY WMS_ProdWH.ProductID " & vbNewLine


            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True

                Case Else
                    For Each dtrRow As DataRow In dtsData.Tables(0).Rows
                        If IsDBNull(dtrRow("SOHQty")) = False Then
                            ' GROUP BY ProductID gives each product one row, so Add never meets a
                            ' duplicate key. A NULL total is stored as 0, and products with no
                            ' WMS_ProdWH row get no entry at all.
                            dicProductStock.Add(dtrRow("ProductID"), dtrRow("SOHQty"))
                        Else
                            dicProductStock.Add(dtrRow("ProductID"), 0)
                        End If
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dicProductStock
    End Function

    ''' <summary>
    ''' Same calculation as GetTotalProductStock, but limited to one warehouse both in the main
    ''' query and in the movement subquery.
    ''' </summary>
    Public Shared Function GetProductStock(ByVal lstProductID As List(Of Long), ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars, ByVal dteStockDate As Date) As Dictionary(Of Int64, Decimal)
        Dim sSQL As String
        Dim dicProductStock As New Dictionary(Of Int64, Decimal)
        Try
            Dim dtsData As DataSet

            sSQL = ""
            sSQL = "SELECT SUM(WMS_ProdWH.SOHQty) + SUM(WMS_ProdWH.WIPQty) "
            If dteStockDate.Date <> Today Then
                sSQL &= " - ISNULL(SUM(Trans.TotalQty), 0) "
            End If
            sSQL &= "AS SOHQty "
            sSQL &= ", WMS_ProdWH.ProductID AS ProductID"
            sSQL = sSQL & " FROM WMS_ProdWH "
            If dteStockDate.Date <> Today Then
                sSQL &= " LEFT JOIN (" & vbNewLine
                sSQL &= "     SELECT SUM(Qty) AS TotalQty, ProductID, WarehouseID FROM WMS_StockTransaction WHERE ProductID IN (" & String.Join(",", lstProductID)
                sSQL &= ") AND DocumentDate > " & typConnection.dbcConnector.Date2SQL(dteStockDate) & vbNewLine
                sSQL &= "   AND WarehouseID = " & lWarehouseID
                sSQL &= "     GROUP BY ProductID, WarehouseID" & vbNewLine
                sSQL &= " ) AS Trans ON Trans.ProductID = WMS_ProdwH.ProductID AND Trans.WarehouseID = WMS_ProdWH.WarehouseID " & vbNewLine
            End If
            sSQL &= " WHERE WMS_ProdWH.ProductID IN( " & String.Join(",", lstProductID) & ") "
            sSQL &= " AND WMS_ProdWH.WarehouseID = " & lWarehouseID
            sSQL &= " GROUP BY WMS_ProdWH.ProductID " & vbNewLine

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True

                Case Else
                    For Each dtrRow As DataRow In dtsData.Tables(0).Rows
                        If IsDBNull(dtrRow("SOHQty")) = False Then
                            ' As in GetTotalProductStock, one entry per product found, with NULL
                            ' totals stored as 0.
                            dicProductStock.Add(dtrRow("ProductID"), dtrRow("SOHQty"))
                        Else
                            dicProductStock.Add(dtrRow("ProductID"), 0)
                        End If
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dicProductStock
    End Function

    ''' <summary>
    ''' Returns the ID for the exact warehouse, principal and product, or 0 when there is no row or
    ''' the query fails, since lProdWH is never assigned in those cases.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHID(ByVal lWarehouseID As Int64, ByVal lPrincipalID As Int64,
                                         ByVal lProductID As Int64, ByVal typConnection As clsConnectionVars) As Int64
        Dim sSQL As String, lProdWH As Int64

        Try

            sSQL = " SELECT ID FROM WMS_ProdWH "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " WarehouseID = " & lWarehouseID
            sSQL = sSQL & " AND "
            sSQL = sSQL & " PrincipalID = " & lPrincipalID
            sSQL = sSQL & " AND "
            sSQL = sSQL & " ProductID = " & lProductID

            ' Get the product-warehouse object
            With typConnection
                Dim dtsData As DataSet = .dbcConnector.GetDataSet(sSQL)

                Select Case .dbcConnector.DatasetIsEmpty(dtsData)
                    Case TrueFalseErrorType.Error
                        .chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.True
                        ' No WMS_ProdWH Data
                    Case Else
                        lProdWH = dtsData.Tables(0).Rows(0).Item("ID")
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lProdWH

    End Function

    ''' <summary>
    ''' A principal of 0 matches any principal. A nonzero lExceptID leaves out that row, so a record
    ''' is not counted against itself. Only a found row returns True, and every other path ends with
    ''' the function's default False.
    ''' </summary>
    Public Shared Function IsExistProductWarehouse(ByVal lWarehouseID As Long, ByVal lPrincipalID As Long, ByVal lProductID As Int64, ByVal lExceptID As Int64, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String, sWhere As String
        Dim dtsData As DataSet

        Try
            sSQL = ""
            sWhere = "WHERE "
            sWhere = sWhere & " WarehouseID = " & lWarehouseID
            sWhere = sWhere & " AND ProductID = " & lProductID
            If lPrincipalID <> 0 Then sWhere = sWhere & " and PrincipalID = " & lPrincipalID
            If lExceptID <> 0 Then sWhere = sWhere & " AND ID <> " & lExceptID
            sSQL = GetSQL_WMS_ProdWH(typConnection, sWhere)

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True

                Case Else
                    If dtsData.Tables(0).Rows.Count > 0 Then Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' True only when the exact principal, warehouse and product row exists and is active. Missing,
    ''' inactive and error cases all return False.
    ''' </summary>
    Public Shared Function IsActiveProductWarehouse(ByVal lWarehouseID As Int64, ByVal lPrincipalID As Int64, ByVal lProductID As Int64, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String, sWhere As String
        Dim dtsData As DataSet

        IsActiveProductWarehouse = False

        Try
            sSQL = ""
            sWhere = "WHERE "
            sWhere = sWhere & "PrincipalID = " & lPrincipalID
            sWhere = sWhere & " AND WarehouseID = " & lWarehouseID
            sWhere = sWhere & " AND ProductID = " & lProductID
            sWhere = sWhere & " AND Active = " & YesNoType.Yes

            sSQL = GetSQL_WMS_ProdWH(typConnection, sWhere)

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True

                Case Else
                    If dtsData.Tables(0).Rows.Count > 0 Then Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Applies one stock transaction to the row's counters, creating the row if missing, through
    ''' GetSQL_Update_SOHField. It uses ExecTransaction and never begins or commits, so it runs on
    ''' whatever transaction the connector has open.
    ''' </summary>
    Public Shared Function UpdateWMS_ProdWH(ByVal typConnection As clsConnectionVars, ByVal typStockTransaction As cls_WMS_StockTransaction) As Boolean
        Dim sSQL As String
        Dim dcConnector As iDatabaseInterface
        Dim bSuccess As Boolean

        Try
            sSQL = ""
            dcConnector = typConnection.dbcConnector

            sSQL = GetSQL_Update_SOHField(typStockTransaction, typConnection)

            bSuccess = dcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Inserts a new active row with no bin ranges. bMustAdd is False, so a bin-range failure
    ''' aborts it, and linking is off. Leaving lBinLocationID out stores bin 0.
    ''' </summary>
    Public Shared Function CreateProductWarehouse(ByVal lPrincipalID As Int64, ByVal lWarehouseID As Int64, ByVal lProductID As Int64, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal lBinLocationID As Int64 = Nothing) As Boolean
        Dim bOK As Boolean

        Try
            Dim typProductWarehouse As New cls_WMS_ProdWH

            typProductWarehouse.Active = YesNoType.Yes
            ' An empty range array is passed, so the row starts with no bin ranges of its own.
            typProductWarehouse.BinRanges = {}
            typProductWarehouse.LastUpdated = Now()
            typProductWarehouse.PrincipalID = lPrincipalID
            typProductWarehouse.ProductID = lProductID
            typProductWarehouse.WarehouseID = lWarehouseID
            typProductWarehouse.BinLocationID = lBinLocationID
            bOK = InsertWMS_ProdWH(typConnection, typProductWarehouse, bWithinTxn, False, False)
            Return bOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the warehouse grid query. On an error it reports and still returns the dataset it got.
    ''' </summary>
    Public Shared Function GetWarehousesColumns(ByVal typConnection As clsConnectionVars) As DataSet
        Dim dtsWarehouses As New DataSet, sSQL As String

        Try

            ' Populate Warehouses grid
            sSQL = ""
            sSQL = GetSQL_WarehousesGrid(typConnection)
            dtsWarehouses = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsWarehouses) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsWarehouses
    End Function

    ''' <summary>
    ''' Adds dCommitAmount to CommittedQty, or to FcstCommittedQty when forecasting, and dSOHAmt to
    ''' SOHQty for one row by ID. For example, 3 and -2 for row 42 give "… + 3, [SOHQty] = [SOHQty]
    ''' + -2 WHERE [ID] = 42". Unlike the builders above, it neither creates a missing row nor
    ''' touches LastUpdated.
    ''' </summary>
    Public Shared Function GetSQL_IncreaseAmounts(ByVal dCommitAmount As Double,
                                                  ByVal dSOHAmt As Double, ByVal lProdWHID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bForecast As Boolean = False) As String
        Dim sSQL As String = ""

        GetSQL_IncreaseAmounts = sSQL

        Try
            Dim sColumns As String = ""

            ' With both amounts zero, the preset empty string is returned, so a caller adding it
            ' to a batch adds nothing.
            If dCommitAmount = 0 And dSOHAmt = 0 Then Exit Function

            sSQL = "UPDATE WMS_ProdWH SET "

            ' Commitment Amount
            If dCommitAmount <> 0 Then
                If bForecast = True Then
                    sColumns = sColumns & " [FcstCommittedQty] = [FcstCommittedQty] + " & dCommitAmount
                Else
                    sColumns = sColumns & " [CommittedQty] =  [CommittedQty] + " & dCommitAmount
                End If
            End If

            If dSOHAmt <> 0 Then
                ' The comma is added only when the commit column was written first, so a SOH-only
                ' update has no leading comma.
                If sColumns.Length > 0 Then
                    sColumns = sColumns & ", "
                End If
                sColumns = sColumns & " [SOHQty] = [SOHQty] + " & dSOHAmt
            End If

            sSQL = sSQL & sColumns

            sSQL = sSQL & " WHERE [ID] = " & lProdWHID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns True without a query when either ID is 0. Otherwise it looks for a row for the
    ''' product in the warehouse, under any principal. If none exists, it asks the user or, with
    ''' bPromptForNew False, returns False. Answering Yes returns True, and no row is created here.
    ''' </summary>
    Public Shared Function IsValidProductInProdWH(ByVal lProductID As Int64, ByVal lWarehouseID As Int64, ByVal typConnection As clsConnectionVars, Optional ByVal bPromptForNew As Boolean = True) As Boolean
        Dim typProdWH As New cls_WMS_ProdWH
        Dim dtsData As DataSet, sSQLCondition As String, sSQL As String

        Try
            IsValidProductInProdWH = True
            If lProductID = 0 Or lWarehouseID = 0 Then Exit Function

            sSQLCondition = ""
            sSQL = ""
            sSQLCondition = " WHERE [ProductID] = " & lProductID
            sSQLCondition = sSQLCondition & " AND [WarehouseID] = " & lWarehouseID

            sSQL = GetSQL_WMS_ProdWH(typConnection, sSQLCondition)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            typProdWH = Populate_WMS_ProdWH(typConnection, dtsData, 0)
            If typProdWH.ID = 0 Then
                ' Create a new ProdWH ?
                If bPromptForNew Then
                    ' Only a No answer turns the result to False, so the caller decides what to do
                    ' after a Yes.
                    If typConnection.chlHandler.MLMsg_Handler("frmStockReceipt_15", MsgBoxStyle.Question + MsgBoxStyle.YesNo, New String() {}) = MsgBoxResult.No Then
                        IsValidProductInProdWH = False
                    End If
                Else
                    IsValidProductInProdWH = False
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The principal filter is used only when lPrincipalID is nonzero, so with 0 the ID of the
    ''' first row for any principal is returned. No match gives 0.
    ''' </summary>
    Public Shared Function GetProdWHID(ByVal typConnection As clsConnectionVars, ByVal lProductID As Int64, ByVal lWarehouseID As Int64, Optional ByVal lPrincipalID As Int64 = 0) As Int64
        Dim dcConnector As iDatabaseInterface
        Dim chlHandler As CentralHandlerLibrary.Handler
        Dim sSQL As String

        Try
            dcConnector = typConnection.dbcConnector
            chlHandler = typConnection.chlHandler
            sSQL = ""
            sSQL = " WHERE ProductID = " & lProductID
            sSQL = sSQL & " AND WarehouseID = " & lWarehouseID
            If lPrincipalID <> 0 Then sSQL = sSQL & " AND PrincipalID = " & lPrincipalID
            GetProdWHID = GetWMS_ProdWH(typConnection, sSQL, True).ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

#Region "iGetDetails"
    ''' <summary>
    ''' For an ID search, the row is read directly by WMS_ProdWH ID, with no active, warehouse,
    ''' principal, customer or type filters. For Code or Description searches, those filters apply,
    ''' and the ByRef outputs are filled only when exactly one row matches.
    ''' </summary>
    Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = "", dtsData As DataSet
            ' Non-ID searches are wrapped in a subquery with TOP 2, so that a second match can be
            ' detected without reading every row.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL = sSQL & " SELECT TOP 2 * FROM ("
            End If
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [WMS_ProdWH].[ID] "
            sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(chlHandler, "Code", "Product", "Product_ML", "Code")
            sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(chlHandler, "LongDescription", "Product", "Product_ML", "LongDescription")
            sSQL = sSQL & ", [Product].[PrincipalID] " & vbNewLine
            sSQL = sSQL & ", [Product].[NonInventoryItem] " & vbNewLine
            sSQL = sSQL & ", [Product].[MakeItem] " & vbNewLine
            sSQL = sSQL & ", [Product].[BuyItem] " & vbNewLine
            sSQL = sSQL & ", [Product].[NonSaleableItem] " & vbNewLine
            sSQL = sSQL & ", [Product].[CustomerID] "
            sSQL = sSQL & ", [WMS_ProdWH].[Active] "
            sSQL = sSQL & ", [WMS_ProdWH].[WarehouseID] "
            sSQL = sSQL & " FROM [WMS_ProdWH] "
            sSQL = sSQL & " LEFT JOIN [Product] ON [Product].ID = WMS_ProdWH.ProductID "
            sSQL = sSQL & " LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID]"
            sSQL = sSQL & " AND [Product_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & " " & vbNewLine
            ' The ID search closes the query here and never opens the subquery.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL = sSQL & " WHERE [WMS_ProdWH].[ID] = " & lID
            Else
                sSQL = sSQL & " ) As [ProductWH] "
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    ' Code and Description are compared for exact equality against the
                    ' language-resolved values, not with LIKE. The search text is quoted by
                    ' Str2SQL.
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL = sSQL & " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL = sSQL & " LongDescription = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                ' Only active product-warehouse rows can be picked by code or description.
                sSQL = sSQL & " AND Active = " & YesNoType.Yes & " "

                If sSearch1 <> "" Then
                    ' sSearch1 and sSearch2 carry the warehouse and principal IDs as text. Val
                    ' turns non-numeric text into 0.
                    sSQL = sSQL & " AND [WarehouseID] = " & CLng(Val(sSearch1))
                End If

                If sSearch2 <> "" Then
                    sSQL = sSQL & " AND [PrincipalID] = " & CLng(Val(sSearch2))
                End If

                If _lCustomerID <> 0 Then
                    ' Products with CustomerID 0 stay visible alongside those of the customer and
                    ' its parent.
                    sSQL = sSQL & " AND (CustomerID = 0 OR CustomerID = " & _lCustomerID & " OR CustomerID = " & _lParentID & ") "
                End If

                Dim sWhere As String = ""
                ' Only these four search types add a condition. Any other type leaves sWhere empty
                ' and adds nothing.
                Select Case Val(_eProdSearchType)
                    Case eProdSearchType.AllStockGroupNonSerial
                        sWhere = " NonInventoryItem = " & YesNoType.No
                    Case eProdSearchType.MakeOnly
                        sWhere = " MakeItem = " & YesNoType.Yes
                    Case eProdSearchType.PurchaseOnly
                        sWhere = " BuyItem = " & YesNoType.Yes
                    Case eProdSearchType.NonSaleableOnly
                        sWhere = " NonSaleableItem = " & YesNoType.No & ""
                    Case Else
                        sWhere = ""
                End Select

                If sWhere <> "" Then
                    ' sSQL is never empty at this point, so AND is always added before the type
                    ' condition.
                    If sSQL <> "" Then sSQL = sSQL & " AND "
                    sSQL = sSQL & sWhere
                End If

            End If

            dtsData = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case Else
                    ' Two rows mean the code or description is ambiguous. The method returns False
                    ' and leaves the ByRef values unchanged.
                    If dtsData.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        ' The single row's code, description and WMS_ProdWH ID are written back
                        ' through the ByRef parameters.
                        sCode = dtsData.Tables(0).Rows(0).Item("Code")
                        sDescription = dtsData.Tables(0).Rows(0).Item("LongDescription")
                        lID = dtsData.Tables(0).Rows(0).Item("ID")
                        Return True
                    End If
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Always opens its own transaction and sends one UPDATE per record. The first failure stops
    ''' the loop and rolls back every earlier update. An empty list leaves bOK False, so it rolls
    ''' back and returns False.
    ''' </summary>
    Public Shared Function UpdateMinMaxList(lstWMS_ProdWH As List(Of cls_WMS_ProdWH), typConnection As clsConnectionVars) As Boolean
        'Updates the min/max stock levels and active flag of all the passed records within one transaction
        Dim bOK As Boolean = False
        Try

            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = ""


            For Each typProdWH As cls_WMS_ProdWH In lstWMS_ProdWH

                sSQL = ""
                sSQL = " UPDATE [WMS_ProdWH] SET "
                sSQL = sSQL & "  [MinStockLevel] = " & typProdWH.MinStockLevel
                sSQL = sSQL & ", [MaxStockLevel] = " & typProdWH.MaxStockLevel
                sSQL = sSQL & ", [Active] = " & typProdWH.Active
                sSQL = sSQL & " WHERE  [ID] = " & typProdWH.ID

                ' Each record is its own round trip. None of them is committed until every one has
                ' worked.
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bOK = False Then Exit For

            Next

            ' A failed commit also sets bOK to False, which sends it into the rollback below.
            If bOK = True Then bOK = typConnection.dbcConnector.CommitTransaction
            If bOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                ' An error is shown only when the connector recorded an exception.
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


            Return bOK

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, which is reported before False is returned.
        Return False
    End Function

End Class
