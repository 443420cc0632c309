''' <summary>
''' Builds stock valuations, each a header row in WMS_StockValuation plus per-product detail rows
''' that rebuild stock levels as they stood at a cut-off, and also reads and writes that header.
''' GenerateStockValuation and RegenerateStockValuation each open one transaction and write the
''' header through the GetSQL_Insert/Update builders. They then run a single SQL batch from
''' GetSQL_PopulateValuations, or from GetSQL_PopulateValuations_ByReceiptDate when PrincipalID is
''' above zero, and commit only if every step succeeded. Each batch starts from current on-hand
''' quantities, subtracts the stock transactions made after the cut-off, then attaches unit costs
''' and, optionally, list prices. Reading runs GetWMS_StockValuation, then
''' GetSQL_WMS_StockValuation, then Populate_WMS_StockValuation, which maps one result row into a
''' cls_WMS_StockValuation.
''' </summary>
Public Class clsStockValuation
    ''' <summary>
    ''' Cached ID of the price level whose DiscountLevel is 0. It is shared by all calls in the
    ''' process and looked up only while it is still zero, so after the first successful lookup it
    ''' is reused.
    ''' </summary>
    Private Shared _lListPriceID As Int64
    Private _bAbort As Boolean

    ''' <summary>
    ''' Creates a new valuation in one transaction and returns its new ID. It returns 0 if the
    ''' transaction cannot be started and -1 on any later failure; failures after the transaction
    ''' starts are rolled back and reported through Err_Handler.
    ''' </summary>
    Public Shared Function GenerateStockValuation(ByVal dteDate As Date, ByVal typStockValuation As cls_WMS_StockValuation, _
                                    ByVal bUseCostPlusPricing As Boolean, ByVal typConnection As clsConnectionVars) As Int64
        Try
            Dim bSuccess As Boolean
            Dim sSQL As String = ""

            ' The audit fields are stamped on the object before the insert SQL is built, so the
            ' object holds them, but the insert itself writes Lastupdated with the server's
            ' getdate().
            typStockValuation.Lastupdated = Now
            typStockValuation.UpdatedByID = typConnection.chlHandler.UserID

            If typConnection.dbcConnector.BeginTransaction() = False Then Return 0

            sSQL = GetSQL_Insert_WMS_StockValuation(typStockValuation, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSuccess = True Then
                ' The identity must be copied into the object before the population SQL is built,
                ' because every statement in that batch stamps or filters detail rows by
                ' typStockValuation.ID.
                typStockValuation.ID = typConnection.dbcConnector.Identity()

                ' A principal-specific valuation is built per receipt date from batch/bin receipt
                ' stock; otherwise the warehouse product totals are used.
                If typStockValuation.PrincipalID > 0 Then
                    sSQL = GetSQL_PopulateValuations_ByReceiptDate(typStockValuation, typConnection)
                Else
                    sSQL = GetSQL_PopulateValuations(typStockValuation, bUseCostPlusPricing, typConnection)
                End If
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bSuccess = True Then
                bSuccess = typConnection.dbcConnector.CommitTransaction
            End If

            ' Reached when the insert, the population batch or the commit fails. All of them run
            ' inside the same transaction, so the rollback also removes the header row.
            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            If bSuccess Then
                Return typStockValuation.ID
            Else
                Return -1
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Rebuilds an existing valuation whose ID is already set. It updates the header, wipes its
    ''' detail rows and repopulates them, all in one transaction, so a failure rolls back to the
    ''' previous details. It returns True only when everything commits and the ID is non-zero.
    ''' </summary>
    Public Shared Function RegenerateStockValuation(ByVal typStockValuation As cls_WMS_StockValuation, _
                                    ByVal bUseCostPlusPricing As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim bSuccess As Boolean
            Dim sSQL As String = ""

            typStockValuation.UpdatedByID = typConnection.chlHandler.UserID
            typStockValuation.Lastupdated = Now

            If typConnection.dbcConnector.BeginTransaction() = False Then Return False

            sSQL = GetSQL_Update_WMS_StockValuation(typStockValuation, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSuccess = True Then
                ' The old details must go first; otherwise the population INSERT would add a
                ' second set of rows for the same StockValuationID next to the old ones.
                sSQL = "DELETE FROM WMS_StockValuationDetail WHERE StockValuationID =" & typStockValuation.ID
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If


            If bSuccess = True Then
                If typStockValuation.PrincipalID > 0 Then
                    sSQL = GetSQL_PopulateValuations_ByReceiptDate(typStockValuation, typConnection)
                Else
                    sSQL = GetSQL_PopulateValuations(typStockValuation, bUseCostPlusPricing, typConnection)
                End If
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bSuccess = True Then
                bSuccess = typConnection.dbcConnector.CommitTransaction
            End If

            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            If bSuccess Then
                Return typStockValuation.ID <> 0
            Else
                Return False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns one multi-statement SQL batch that fills WMS_StockValuationDetail for valuations
    ''' without a principal-by-receipt split. Steps: copy current SOH/WIP per product and warehouse,
    ''' reverse later transactions, drop rows left at zero, set UnitCost, and set ListPrice unless
    ''' cost-plus pricing is used. The statements depend on running in this order within one batch.
    ''' </summary>
    Private Shared Function GetSQL_PopulateValuations(ByVal typStockValuation As cls_WMS_StockValuation, _
                                                ByVal bUseCostPlusPricing As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim ValuationDate As DateTime
        Dim lbin_locationID As Int64

        Try
            With typStockValuation.ValuationDate
                ' The cut-off is moved to 23:59:59 so that transactions on the valuation day
                ' itself stay in the snapshot. For a valuation on the 31st, a 15:00 transaction
                ' that day is not greater than 23:59:59 and is not reversed; one on the 1st is.
                ValuationDate = New DateTime(.Year, .Month, .Day, 23, 59, 59)
            End With
            If _lListPriceID = 0 Then
                _lListPriceID = Pricing.clsPriceLevel.GetPriceLevel("WHERE DiscountLevel = 0", typConnection.chlHandler, typConnection.dbcConnector).ID
            End If
            ' The warehouse's WIP bin decides below how reversed quantities are split between SOH
            ' and WIP.
            lbin_locationID = (clsWarehouse.GetWarehouse(typConnection, typStockValuation.WarehouseID, True, False)).WIPBinLocationID

            ' Step 1: snapshot today's quantities from WMS_ProdWH into detail rows stamped with
            ' this valuation's ID, limited to the principal and, if one is set, to the warehouse.
            sSQL = " INSERT INTO WMS_StockValuationDetail ("
            sSQL &= " WarehouseID "
            sSQL &= ", ProductID "
            sSQL &= ", SOHQty "
            sSQL &= ", WIPQty "
            sSQL &= ", StockValuationID "
            sSQL &= " ) "
            sSQL &= " SELECT "
            sSQL &= "  WarehouseID"
            sSQL &= ", ProductID"
            sSQL &= ", SOHQty "
            sSQL &= ", WIPQty "
            sSQL &= ", " & typStockValuation.ID & " AS StockValuationID "
            sSQL &= " FROM WMS_ProdWH "
            sSQL &= " WHERE PrincipalID = " & typStockValuation.PrincipalID
            If typStockValuation.WarehouseID > 0 Then
                sSQL &= " AND WarehouseID = " & typStockValuation.WarehouseID
            End If

            sSQL &= vbNewLine & vbNewLine

            ' Step 2: subtract the net movement made after the cut-off, which winds each snapshot
            ' row back to the cut-off. Example: a snapshot of SOH 100 and WIP 20, with later
            ' movements of +30 in an ordinary bin and -5 in the WIP bin, gives Transactions SOH 30
            ' and WIP -5, so the detail row ends at SOH 70 and WIP 25.
            sSQL &= " UPDATE WMS_StockValuationDetail " & vbNewLine
            sSQL &= " SET SOHQty = WMS_StockValuationDetail.SOHQty - Transactions.SOHQty"
            sSQL &= " , WMS_StockValuationDetail.WIPQty = WMS_StockValuationDetail.WIPQty - Transactions.WIPQty " & vbNewLine
            sSQL &= " FROM WMS_StockValuationDetail " & vbNewLine
            sSQL &= " INNER JOIN ( " & vbNewLine
            sSQL &= " SELECT " & vbNewLine
            ' For an Int64, comparing with Nothing tests against 0, so the split is applied only
            ' when the warehouse has a non-zero WIP bin; otherwise every movement counts as SOH.
            If lbin_locationID <> Nothing Then
                sSQL &= " SUM(CASE WHEN BinLocationID = " & lbin_locationID & " THEN " & vbNewLine
                sSQL &= "   0 " & vbNewLine
                sSQL &= " ELSE " & vbNewLine
                sSQL &= "   Qty " & vbNewLine
                sSQL &= " END) AS SOHQty  "
                sSQL &= ", SUM(CASE WHEN BinLocationID = " & lbin_locationID & " THEN " & vbNewLine
                sSQL &= "   Qty " & vbNewLine
                sSQL &= " ELSE " & vbNewLine
                sSQL &= "   0 " & vbNewLine
                sSQL &= " END) AS WIPQty  "
            Else
                sSQL &= " SUM(Qty) AS SOHQty " & vbNewLine
                sSQL &= ", 0 AS WIPQty "
            End If
            sSQL &= " , ProductID " & vbNewLine
            sSQL &= " , WarehouseID " & vbNewLine
            sSQL &= " FROM WMS_StockTransaction " & vbNewLine
            sSQL &= " WHERE "
            ' With a stocktake set, the cut-off is a transaction ID instead of a date. Every
            ' transaction with an ID above the newest TransactionType 10 row whose ReferenceID is
            ' the stocktake is reversed, so this relies on IDs rising in posting order.
            If typStockValuation.StocktakeID > 0 Then
                '17/06/2014 - Enhancement 30156 - Stocktake application chocs when creating a Stock Valuation with Stocktake as a parameter
                sSQL &= " WMS_StockTransaction.ID > " & "(SELECT TOP 1 ID FROM WMS_StockTransaction WHERE TransactionType = " & 10
                sSQL &= " AND ReferenceID = " & typStockValuation.StocktakeID & "ORDER BY ID DESC) "
            Else
                sSQL &= " DocumentDate > " & typConnection.dbcConnector.Date2SQL(ValuationDate)
            End If
            sSQL &= " AND PrincipalID = " & typStockValuation.PrincipalID
            If typStockValuation.WarehouseID > 0 Then
                sSQL &= " AND WarehouseID = " & typStockValuation.WarehouseID
            End If
            sSQL &= " GROUP BY ProductID, WarehouseID " & vbNewLine
            ' The join also filters on StockValuationID, so only this valuation's detail rows are
            ' adjusted. Products with no later transactions find no match and keep their snapshot
            ' values.
            sSQL &= " ) AS Transactions ON Transactions.ProductID = WMS_StockValuationDetail.ProductID " & vbNewLine
            sSQL &= " AND Transactions.WarehouseID = WMS_StockValuationDetail.WarehouseID " & vbNewLine
            sSQL &= " AND WMS_StockValuationDetail.StockValuationID = " & typStockValuation.ID & vbNewLine & vbNewLine
            ' Step 3: drop rows that end up with no stock. The preference clause below is appended
            ' straight onto this DELETE's WHERE, so the DELETE must stay the last statement in
            ' sSQL until then.
            sSQL &= " DELETE FROM WMS_StockValuationDetail WHERE SOHQty = 0 AND WIPQty = 0 "
            sSQL &= " AND StockValuationID = " & typStockValuation.ID

            ' When zero-stock products are to be included, rows are kept for products with any
            ' transaction whose TransactionDate falls inside the GL period containing the
            ' valuation date; other zero rows are still deleted.
            If clsClientPreferences.GetClientPrefDefaultID("INCLUDE_ZERO_STOCK_PRODUCTS", typConnection) = clsYesNoVar.Yes(typConnection) Then
                'If we are including products that have zero stock,
                ' keep those that were transacted in during the same period as the valuation date
                Dim typPeriod As New cls_FMS_GL_Calendar
                ' Fills typPeriod with the start and end dates of the GL period that contains the
                ' valuation date.
                clsGL_CalendarFunction.GetGLPeriodID(typStockValuation.ValuationDate, typPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus)
                sSQL = sSQL & " AND ProductID NOT IN (SELECT DISTINCT ProductID FROM WMS_StockTransaction" & _
                    " WHERE TransactionDate BETWEEN " & typConnection.dbcConnector.Date2SQL(typPeriod.PeriodStartDate) & _
                    " AND " & typConnection.dbcConnector.Date2SQL(typPeriod.PeriodEndDate) & ")"
            End If

            ' Step 4: UnitCost is the newest ProductCost effective on or before the cut-off, or 0
            ' when the product has no such cost row.
            sSQL = sSQL & vbNewLine & vbNewLine
            sSQL = sSQL & " UPDATE WMS_StockValuationDetail "
            sSQL = sSQL & " SET UnitCost = ISNULL((SELECT TOP 1 CostPrice FROM [ProductCost] WHERE [ProductID] = WMS_StockValuationDetail.ProductID"
            sSQL = sSQL & " AND EffectiveDate <= " & typConnection.dbcConnector.Date2SQL(ValuationDate)
            sSQL = sSQL & " ORDER BY EffectiveDate DESC), 0)"
            sSQL = sSQL & " FROM WMS_StockValuationDetail "
            sSQL = sSQL & " WHERE WMS_StockValuationDetail.StockValuationID = " & typStockValuation.ID & vbNewLine

            ' When cost-plus pricing is used, ListPrice is not populated at all.
            If bUseCostPlusPricing = False Then
                'Populate LIST PRICE from the standard price list (the price level with DiscountLevel = 0)
                sSQL = sSQL & " UPDATE WMS_StockValuationDetail "
                sSQL = sSQL & " SET ListPrice = ISNULL((SELECT TOP 1 "
                sSQL = sSQL & vbTab & "      Price "
                sSQL = sSQL & "    FROM [ProductPriceLevel] "
                sSQL = sSQL & "    WHERE [ProductID] = WMS_StockValuationDetail.ProductID "
                ' Uses the shared cached price level ID looked up at the start of this method.
                sSQL = sSQL & "    AND PriceLevelID = " & _lListPriceID
                sSQL = sSQL & "    AND EffectiveDate <= " & typConnection.dbcConnector.Date2SQL(ValuationDate)
                sSQL = sSQL & "    ORDER BY EffectiveDate DESC),0) "
                sSQL = sSQL & " FROM WMS_StockValuationDetail "
                sSQL = sSQL & " WHERE WMS_StockValuationDetail.StockValuationID = " & typStockValuation.ID & vbNewLine
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the SQL batch used when a principal is set. It values stock per receipt date through
    ''' the staging table WMS_StockValuationBatchBin. Current receipt-level SOH is copied in per
    ''' bin, product, grade, batch and dates, later movements are subtracted, the rows are rolled up
    ''' into WMS_StockValuationDetail per warehouse, product and receipt date, and the staging rows
    ''' are then removed. It returns an empty string if building fails.
    ''' </summary>
    Public Shared Function GetSQL_PopulateValuations_ByReceiptDate(ByVal typStockValuation As cls_WMS_StockValuation, ByVal typConnection As clsConnectionVars) As String
        Try
            Dim sbSQL As New Text.StringBuilder

            sbSQL.AppendLine("INSERT INTO WMS_StockValuationBatchBin(StockValuationID, BinLocationID, ProductID, GradeID, Serial_Batch")
            sbSQL.AppendLine(", UseByDate, MfgDate, SOHQty, ReceiptDate, WarehouseID)")
            sbSQL.AppendLine(" SELECT ")
            sbSQL.AppendLine(typStockValuation.ID & " AS StockValuationID ")
            sbSQL.AppendLine("	 , WMS_ProdWHBatchBin.BinLocationID ")
            sbSQL.AppendLine("	 , WMS_ProdWHBatchBin.ProductID ")
            sbSQL.AppendLine("	 , WMS_ProdWHBatchBin.GradeID ")
            sbSQL.AppendLine("	 , WMS_ProdWHBatchBin.Serial_Batch ")
            sbSQL.AppendLine("  , WMS_ProdWHBatchBin.UseByDate ")
            sbSQL.AppendLine("  , WMS_ProdWHBatchBin.MfgDate ")
            ' Receipt-level quantities are summed so that one staging row exists per bin, product,
            ' grade, batch, use-by date, manufacture date, receipt date and warehouse.
            sbSQL.AppendLine("	 , SUM(WMS_ProdWHBatchBinReceipt.SOHQty) AS SOHQty ")
            sbSQL.AppendLine("  , WMS_ProdWHBatchBinReceipt.ReceiptDate ")
            sbSQL.AppendLine("  , WMS_ProdWHBatchBin.WarehouseID ")
            sbSQL.AppendLine(" FROM WMS_ProdWHBatchBin ")
            sbSQL.AppendLine(" INNER JOIN WMS_ProdwHBatchBinReceipt ON WMS_ProdwHBatchBinReceipt.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID ")
            sbSQL.AppendLine(" LEFT JOIN Product ON Product.ID = WMS_ProdWHBatchBin.ProductID ")
            sbSQL.AppendLine(" WHERE WMS_ProdWHBatchBin.PrincipalID = " & typStockValuation.PrincipalID)
            If typStockValuation.WarehouseID > 0 Then
                sbSQL.AppendLine(" AND WMS_ProdWHBatchBin.WarehouseID = " & typStockValuation.WarehouseID)
            End If
            sbSQL.AppendLine(" GROUP BY WMS_ProdWHBatchBin.BinLocationID, WMS_ProdWHBatchBin.ProductID, WMS_ProdWHBatchBin.GradeID, WMS_ProdWHBatchBin.Serial_Batch ")
            sbSQL.AppendLine("  , WMS_ProdWHBatchBin.UseByDate, WMS_ProdWHBatchBin.MfgDate, Product.SOH_UOMID, Product.Storage_UOMID, Product.DGClassID ")
            sbSQL.AppendLine("  , WMS_ProdWHBatchBin.PrincipalID, Product.ProductGroupID, Product.StorageProdGroupID ")
            sbSQL.AppendLine("  , WMS_ProdWHBatchBinReceipt.ReceiptDate, WMS_ProdWHBatchBin.WarehouseID ")
            ' Wind back: subtract the receipt quantities of stock transactions dated after the
            ' valuation date, matched on the same bin, product, grade, batch, dates and receipt
            ' date.
            sbSQL.AppendLine("UPDATE WMS_StockValuationBatchBin ")
            sbSQL.AppendLine("	SET SOHQty = SOHQty - ReceiptTransaction.Qty ")
            sbSQL.AppendLine(" FROM WMS_StockValuationBatchBin")
            sbSQL.AppendLine(" INNER JOIN (")
            sbSQL.AppendLine("       SELECT SUM(WMS_ProdWHBatchBinReceiptTransaction.SOHQty) AS Qty ")
            sbSQL.AppendLine("		    , WMS_StockTransaction.BinLocationID ")
            sbSQL.AppendLine("		    , WMS_StockTransaction.ProductID ")
            sbSQL.AppendLine("		    , WMS_StockTransaction.GradeID ")
            sbSQL.AppendLine("		     , WMS_StockTransaction.Serial_Batch ")

            sbSQL.AppendLine("          , WMS_StockTransaction.UseByDate ")
            sbSQL.AppendLine("          , WMS_StockTransaction.MfgDate ")
            sbSQL.AppendLine("          , WMS_ProdWHBatchBinReceipt.ReceiptDate ")
            sbSQL.AppendLine("          , WMS_StockTransaction.PrincipalID ")

            sbSQL.AppendLine("       FROM WMS_StockTransaction")
            sbSQL.AppendLine("       INNER JOIN WMS_ProdWHBatchBinReceiptTransaction ON WMS_StockTransaction.ID = WMS_ProdWHBatchBinReceiptTransaction.StockTransactionID")
            sbSQL.AppendLine("       INNER JOIN WMS_ProdWHBatchBinReceipt ON WMS_ProdWHBatchBinReceipt.ID = WMS_ProdWHBatchBinReceiptTransaction.ProdWHBatchBinReceiptID ")
            sbSQL.AppendLine("       WHERE ")
            ' Only the date part of DocumentDate is compared, so any movement on the valuation day
            ' itself, at whatever time, stays in the snapshot.
            sbSQL.AppendLine("	       CAST(WMS_StockTransaction.DocumentDate AS Date) > " & typConnection.dbcConnector.Date2SQL(typStockValuation.ValuationDate))
            sbSQL.AppendLine("        AND WMS_StockTransaction.PrincipalID = " & typStockValuation.PrincipalID)
            If typStockValuation.WarehouseID > 0 Then
                sbSQL.AppendLine("    AND WMS_StockTransaction.WarehouseID = " & typStockValuation.WarehouseID)
            End If
            sbSQL.AppendLine("       GROUP BY ")
            sbSQL.AppendLine("		     WMS_StockTransaction.BinLocationID ")
            sbSQL.AppendLine("		   , WMS_StockTransaction.ProductID ")
            sbSQL.AppendLine("		   , WMS_StockTransaction.GradeID ")
            sbSQL.AppendLine("	 	   , WMS_StockTransaction.Serial_Batch ")

            sbSQL.AppendLine("        , WMS_StockTransaction.UseByDate ")
            sbSQL.AppendLine("        , WMS_StockTransaction.MfgDate ")
            sbSQL.AppendLine("        , WMS_ProdWHBatchBinReceipt.ReceiptDate ")
            sbSQL.AppendLine("        , WMS_StockTransaction.PrincipalID ")

            sbSQL.AppendLine("	) AS ReceiptTransaction ON ")
            sbSQL.AppendLine("		ReceiptTransaction.BinLocationID = WMS_StockValuationBatchBin.BinLocationID")
            sbSQL.AppendLine("		AND ReceiptTransaction.ProductID = WMS_StockValuationBatchBin.ProductID")
            sbSQL.AppendLine("		AND ReceiptTransaction.GradeID = WMS_StockValuationBatchBin.GradeID")
            sbSQL.AppendLine("		AND ReceiptTransaction.Serial_Batch = WMS_StockValuationBatchBin.Serial_Batch")

            ' NULL never equals NULL in SQL, so both sides fall back to the same placeholder date.
            ' This lets batches without use-by, manufacture or receipt dates still match and be
            ' adjusted.
            sbSQL.AppendLine("     AND ISNULL(ReceiptTransaction.UseByDate, '1900-01-01') = ISNULL(WMS_StockValuationBatchBin.UseByDate, '1900-01-01') ")
            sbSQL.AppendLine("     AND ISNULL(ReceiptTransaction.MfgDate, '1900-01-01') = ISNULL(WMS_StockValuationBatchBin.MfgDate, '1900-01-01') ")
            sbSQL.AppendLine("     AND ISNULL(ReceiptTransaction.ReceiptDate, '1900-01-01') = ISNULL(WMS_StockValuationBatchBin.ReceiptDate, '1900-01-01')")

            sbSQL.AppendLine("     AND ReceiptTransaction.PrincipalID = " & typStockValuation.PrincipalID)
            sbSQL.AppendLine(" WHERE StockValuationID = " & typStockValuation.ID)
            ' Roll the staging rows up to one detail row per warehouse, product and receipt date.
            ' Bin, grade and batch detail is dropped at this point.
            sbSQL.AppendLine(" INSERT INTO WMS_StockValuationDetail (")
            sbSQL.AppendLine("  WarehouseID ")
            sbSQL.AppendLine(", ProductID ")
            sbSQL.AppendLine(", SOHQty ")
            sbSQL.AppendLine(", StockValuationID ")
            sbSQL.AppendLine(", ReceiptDate ")
            sbSQL.AppendLine(" ) ")
            sbSQL.AppendLine(" SELECT ")
            sbSQL.AppendLine("  WarehouseID")
            sbSQL.AppendLine(", ProductID")
            sbSQL.AppendLine(", SUM(SOHQty) AS SOHQty ")
            sbSQL.AppendLine(", StockValuationID ")
            sbSQL.AppendLine(", ReceiptDate ")
            sbSQL.AppendLine(" FROM WMS_StockValuationBatchBin ")
            sbSQL.AppendLine(" WHERE WMS_StockValuationBatchBin.StockValuationID = " & typStockValuation.ID)
            sbSQL.AppendLine(" GROUP BY WarehouseID, ProductID, ReceiptDate, StockValuationID")
            sbSQL.AppendLine(vbNewLine)
            ' The staging rows are only needed inside this batch and are removed once the detail
            ' rows exist. Zero-quantity detail rows are then deleted.
            sbSQL.AppendLine("DELETE FROM WMS_StockValuationBatchBin WHERE StockValuationID = " & typStockValuation.ID)
            sbSQL.AppendLine("DELETE FROM WMS_StockValuationDetail WHERE SOHQty = 0 AND WIPQty = 0 ")
            sbSQL.AppendLine(" AND StockValuationID = " & typStockValuation.ID)
            sbSQL.AppendLine(" UPDATE WMS_StockValuationDetail ")
            sbSQL.AppendLine(" SET UnitCost = ISNULL((SELECT TOP 1 CostPrice FROM [ProductCost] WHERE [ProductID] = WMS_StockValuationDetail.ProductID")
            ' Each row is costed at the newest ProductCost effective on or before its receipt
            ' date, or on or before the valuation date when the receipt date is null; it falls
            ' back to 0 if no cost exists.
            sbSQL.AppendLine(" AND EffectiveDate <= ISNULL(ReceiptDate, " & typConnection.dbcConnector.Date2SQL(typStockValuation.ValuationDate) & ") ORDER BY EffectiveDate DESC), 0)")
            sbSQL.AppendLine(" FROM WMS_StockValuationDetail ")
            sbSQL.AppendLine(" WHERE WMS_StockValuationDetail.StockValuationID = " & typStockValuation.ID)
            Return sbSQL.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Builds an empty single-table schema of valuation summary columns (quantities, costs and
    ''' total price) for a grid to bind to. It returns a DataView over that table, or Nothing if
    ''' construction fails.
    ''' </summary>
    Public Shared Function InitialiseSummaryDataView(ByVal typConnection As clsConnectionVars) As DataView
        Dim dtsValData As DataSet
        Dim dtbValData As DataTable

        Try
            'Create a dataset for the grid to bind to
            dtsValData = New DataSet
            dtbValData = New DataTable("Table")

            dtbValData.Columns.Add(New DataColumn("ID", System.Type.GetType("System.Int64")))
            dtbValData.Columns.Add(New DataColumn("ReferenceID", System.Type.GetType("System.Int64")))
            dtbValData.Columns.Add(New DataColumn("ReferenceCode", System.Type.GetType("System.String")))
            dtbValData.Columns.Add(New DataColumn("ReferenceDesc", System.Type.GetType("System.String")))
            dtbValData.Columns.Add(New DataColumn("SOHQty", System.Type.GetType("System.Decimal")))
            dtbValData.Columns.Add(New DataColumn("WIPQty", System.Type.GetType("System.Decimal")))
            dtbValData.Columns.Add(New DataColumn("TotalQty", System.Type.GetType("System.Decimal")))
            dtbValData.Columns.Add(New DataColumn("UnitCost", System.Type.GetType("System.Decimal")))
            dtbValData.Columns.Add(New DataColumn("SOHCost", System.Type.GetType("System.Decimal")))
            dtbValData.Columns.Add(New DataColumn("WIPCost", System.Type.GetType("System.Decimal")))
            dtbValData.Columns.Add(New DataColumn("TotalCost", System.Type.GetType("System.Decimal")))
            dtbValData.Columns.Add(New DataColumn("TotalPrice", System.Type.GetType("System.Decimal")))
            dtsValData.Tables.Add(dtbValData)
            ' The table is added to a DataSet first so that gcmlFunction.SetDefault can be applied
            ' to it.
            gcmlFunction.SetDefault(dtsValData, "")

            Return New DataView(dtbValData)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    '*********************************************************************************
    ' Procedure:    Populate_WMS_StockValuation
    ' Purpose:   Populates the parameter 'typWMS_StockValuation' with data records returned in the dataset 'dtsDataset'
    ' Returns: A populated cls_WMS_StockValuation.
    '*********************************************************************************
    Public Shared Function Populate_WMS_StockValuation(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Int64 = 0) As cls_WMS_StockValuation
        Dim typWMS_StockValuation As New cls_WMS_StockValuation
        Try
            ' DatasetIsEmpty has three outcomes. Error is reported, and empty returns a blank
            ' object without reporting; both leave every field of typWMS_StockValuation at its
            ' default.
            Dim bResult As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If bResult = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            ElseIf bResult = DBConnector.TrueFalseErrorType.True Then
                Exit Try
            End If

            ' lRow picks the row of the first table. A row index past the end, or a DBNull in any
            ' column converted with CLng, throws into the handler below, and the object is
            ' returned with only the fields set before that point.
            With dtsDataset.Tables(0).Rows(CInt(lRow))
                typWMS_StockValuation.ID = CLng(.Item("ID"))

                ' Only the two date columns are guarded against DBNull; when they are null, those
                ' properties keep their defaults.
                If .Item("ValuationDate") IsNot System.DBNull.Value Then typWMS_StockValuation.ValuationDate = CDate(.Item("ValuationDate"))

                typWMS_StockValuation.WarehouseID = CLng(.Item("WarehouseID"))

                If .Item("Lastupdated") IsNot System.DBNull.Value Then typWMS_StockValuation.Lastupdated = CDate(.Item("Lastupdated"))

                typWMS_StockValuation.UpdatedByID = CLng(.Item("UpdatedByID"))

                typWMS_StockValuation.PrincipalID = CLng(.Item("PrincipalID"))

                typWMS_StockValuation.StocktakeID = CLng(.Item("StocktakeID"))

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_StockValuation
    End Function

    '*********************************************************************************
    ' Function: GetSQL_Insert_WMS_StockValuation. Returns an SQL string used to Insert records in the WMS_StockValuation table.
    ' Returns: SQL String
    '*********************************************************************************
    Public Shared Function GetSQL_Insert_WMS_StockValuation(ByVal typWMS_StockValuation As cls_WMS_StockValuation, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_StockValuation
                ' Insert into table
                sSQL = " INSERT INTO [WMS_StockValuation] "
                sSQL = sSQL & " ( "

                sSQL = sSQL & "  [ValuationDate] "
                sSQL = sSQL & ", [WarehouseID] "
                sSQL = sSQL & ", [Lastupdated] "
                sSQL = sSQL & ", [UpdatedByID] "
                sSQL = sSQL & ", [PrincipalID] "
                sSQL = sSQL & ", [StocktakeID] "

                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "

                sSQL = sSQL & "  " & typConnection.dbcConnector.Date2SQL(.ValuationDate)
                sSQL = sSQL & ", " & .WarehouseID
                ' Lastupdated is taken from the database server clock, not from the object's
                ' Lastupdated value.
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & .UpdatedByID
                sSQL = sSQL & ", " & .PrincipalID
                sSQL = sSQL & ", " & .StocktakeID

                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    '*********************************************************************************
    ' Function: GetSQL_Update_WMS_StockValuation. Returns an SQL string used to Update records in the WMS_StockValuation table.
    ' Returns: SQL String
    '*********************************************************************************
    Public Shared Function GetSQL_Update_WMS_StockValuation(ByVal typWMS_StockValuation As cls_WMS_StockValuation, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_StockValuation
                ' Update table
                sSQL = " UPDATE [WMS_StockValuation] "
                sSQL = sSQL & " SET "

                sSQL = sSQL & "  [ValuationDate] = " & typConnection.dbcConnector.Date2SQL(.ValuationDate)
                sSQL = sSQL & ", [WarehouseID] = " & .WarehouseID
                sSQL = sSQL & ", [Lastupdated] = getdate() "
                sSQL = sSQL & ", [UpdatedByID] = " & .UpdatedByID
                sSQL = sSQL & ", [PrincipalID] = " & .PrincipalID
                sSQL = sSQL & ", [StocktakeID] = " & .StocktakeID

                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    '*********************************************************************************
    ' Function: GetSQL_Delete_WMS_StockValuation. Returns an SQL string used to Delete records in the WMS_StockValuation table.
    ' Returns: SQL String
    '*********************************************************************************
    Public Shared Function GetSQL_Delete_WMS_StockValuation(ByVal typWMS_StockValuation As cls_WMS_StockValuation, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' Delete from table
            sSQL = " DELETE [WMS_StockValuation] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typWMS_StockValuation.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    '*********************************************************************************
    ' Function: GetSQL_WMS_StockValuation. Returns an SQL string used to return a result set from WMS_StockValuation.
    ' Returns: SQL String
    '*********************************************************************************
    Public Shared Function GetSQL_WMS_StockValuation(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ValuationDate] "
            sSQL = sSQL & ", [WarehouseID] "
            sSQL = sSQL & ", [Lastupdated] "
            sSQL = sSQL & ", [UpdatedByID] "
            sSQL = sSQL & ", [PrincipalID] "
            sSQL = sSQL & ", [StocktakeID] "
            sSQL = sSQL & " FROM [WMS_StockValuation] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    '*********************************************************************************
    ' Function: GetWMS_StockValuation
    ' Parameters: Stock Valuation ID.
    ' Returns: A populated class of cls_WMS_StockValuation. If problems then returns an empty class.
    '*********************************************************************************
    Public Shared Function GetWMS_StockValuation(ByVal lWMS_StockValuationID As Int64, ByVal typConnection As clsConnectionVars) As cls_WMS_StockValuation
        Dim typWMS_StockValuation As New cls_WMS_StockValuation
        Try

            typWMS_StockValuation = GetWMS_StockValuation(" WHERE [ID] = " & lWMS_StockValuationID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_StockValuation

    End Function

    '*********************************************************************************
    ' Function: GetWMS_StockValuation
    ' Parameters: 1) Search Clause indicating which Stock Valuation to return.
    '             2) Connection variables.
    ' Returns: cls_WMS_StockValuation
    '*********************************************************************************
    Public Shared Function GetWMS_StockValuation(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_StockValuation
        Dim typWMS_StockValuation As New cls_WMS_StockValuation
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_WMS_StockValuation(typConnection, sSearchClause)
            typWMS_StockValuation = Populate_WMS_StockValuation(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_StockValuation

    End Function

End Class
