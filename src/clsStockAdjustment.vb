''' <summary>
''' Reads, splits and saves warehouse stock adjustments against the WMS_ProdWHBatchBin stock table.
''' GetStockHolding returns one row per bin and batch of a product, optionally split per package
''' line, and SeparateLooseItems then adds a row for any quantity held outside packages, using
''' GetTotalPackageQty and GetLooseItemRow. SaveStockAdjustment posts a set of stock transactions in
''' a fixed order: it inserts the header, which assigns the ID the transactions then carry, then the
''' transactions, stock levels, package lines, optional advices and adjustment lines, each step
''' running only if every earlier one succeeded. The remaining shared methods build and read
''' WMS_StockAdjustment SQL, and GetDetails serves the AdvancedTextBox lookup interface.
''' </summary>
Public Class clsStockAdjustment
    Implements AdvancedTextBox.iGetDetails
    ''' <summary>
    ''' Returns the stock on hand for one product in one principal's warehouse, one row per
    ''' WMS_ProdWHBatchBin record, with blank adjustment columns ready to be filled. When
    ''' bHavePackages is True, each bin row is repeated once per matching undespatched package line,
    ''' and SOHQty and ResultQty show that line's quantity instead of the bin total. Errors go
    ''' through the handler, and the method still returns a DataSet, which is empty if the query
    ''' failed.
    ''' </summary>
    Public Shared Function GetStockHolding(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal sBatchNo As String, _
                                          ByVal bHavePackages As Boolean, ByVal typConnection As clsConnectionVars) As DataSet
        Dim dtsStock As New DataSet
        Try
            Dim sSQL As String = ""
            sSQL = " SELECT " & vbNewLine
            sSQL &= " [WMS_ProdWHBatchBin].[ID] " & vbNewLine
            sSQL &= ", [WMS_ProdWHBatchBin].[BinLocationID] " & vbNewLine
            sSQL &= ", [WMS_ProdWHBatchBin].[Serial_Batch] " & vbNewLine
            sSQL &= ", [WMS_ProdWHBatchBin].[GradeID] " & vbNewLine
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "GradeParam", "GradeParam_ML", "GradeCode") & vbNewLine
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode") & vbNewLine
            sSQL &= ", [WMS_ProdWHBatchBin].UseByDate " & vbNewLine
            sSQL &= ", [WMS_ProdWHBatchBin].MfgDate " & vbNewLine
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationDesc") & vbNewLine
            ' Placeholder columns for the user's adjustment start at zero or blank. The CASTs fix
            ' the DataTable column types to decimal and 64-bit integer rather than the int a bare
            ' 0 literal would produce.
            sSQL &= ", CAST(0 AS Decimal(19,6)) AS [AlterQty] " & vbNewLine
            sSQL &= ", CAST(0 AS Bigint) AS [ReasonID] " & vbNewLine
            sSQL &= ", '' AS [ReasonCode] " & vbNewLine
            sSQL &= ", '' AS [ReasonDesc] " & vbNewLine
            sSQL &= ", 0  AS [IsManualReason] " & vbNewLine
            sSQL &= ", '' AS [Reference] " & vbNewLine
            sSQL &= ", [WMS_ProdWHBatchBin].[InStockTake] AS [InStockTake] " & vbNewLine
            ' OrigSOHQty always carries the bin's full stored quantity, even when SOHQty below is
            ' replaced by a package quantity. SeparateLooseItems compares against it to find stock
            ' held outside packages.
            sSQL &= ", [WMS_ProdWHBatchBin].[SOHQty] AS OrigSOHQty " & vbNewLine
            If bHavePackages = True Then
                ' PackageLines.PackageID is null only when the left join found no package line. An
                ' unpackaged bin therefore keeps its own SOHQty, while a packaged one shows the
                ' package line quantity in both SOHQty and ResultQty.
                sSQL &= ", CASE WHEN PackageLines.PackageID IS NOT NULL THEN " & vbNewLine
                sSQL &= "       [PackageLines].[Quantity]" & vbNewLine
                sSQL &= "  ELSE " & vbNewLine
                sSQL &= "       [WMS_ProdWHBatchBin].[SOHQty] " & vbNewLine
                sSQL &= "  END AS [SOHQty] " & vbNewLine
                sSQL &= ", CASE WHEN PackageLines.PackageID IS NOT NULL THEN " & vbNewLine
                sSQL &= "       [PackageLines].[Quantity]" & vbNewLine
                sSQL &= "  ELSE " & vbNewLine
                sSQL &= "       [WMS_ProdWHBatchBin].[SOHQty] " & vbNewLine
                sSQL &= "  END AS [ResultQty] " & vbNewLine
                sSQL &= ", 0 AS PackageNumberID " & vbNewLine
                sSQL &= ", PackageLines.PackageID " & vbNewLine
                sSQL &= ", PackageLines.PalletNo " & vbNewLine
            Else
                ' Without packages, the package columns are constant zeros and an empty pallet
                ' number, so both query shapes return the same column names.
                sSQL &= ", [WMS_ProdWHBatchBin].[SOHQty] " & vbNewLine
                sSQL &= ", [WMS_ProdWHBatchBin].[SOHQty] AS [ResultQty] " & vbNewLine
                sSQL &= ", 0 AS PackageNumberID " & vbNewLine
                sSQL &= ", 0 AS PackageID " & vbNewLine
                sSQL &= ", '' AS PalletNo " & vbNewLine
            End If

            sSQL &= " FROM [WMS_ProdWHBatchBin] " & vbNewLine
            sSQL &= " LEFT JOIN [Param] AS [GradeParam] ON [GradeParam].[ID] = [WMS_ProdWHBatchBin].[GradeID] " & vbNewLine
            sSQL &= " LEFT JOIN [Param_ML] AS [GradeParam_ML] ON ([GradeParam_ML].[ParamID] = [GradeParam].[ID] " & vbNewLine
            ' The multi-language joins are limited to the session's current language, so the
            ' GetSQL_MLField expressions above read the text for that language.
            sSQL &= " AND [GradeParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & " ) " & vbNewLine

            sSQL &= " LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [WMS_ProdWHBatchBin].[BinLocationID] " & vbNewLine
            sSQL &= " LEFT JOIN [WMS_BinLocation_ML] ON ([WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID] " & vbNewLine
            sSQL &= " AND [WMS_BinLocation_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & " ) " & vbNewLine
            If bHavePackages = True Then
                ' The derived table gathers undespatched package lines for this principal,
                ' warehouse and product. Its WHERE on WMS_PackageLine.ProductID discards package
                ' headers without lines, so the inner left join acts as an inner join and
                ' PackageID is never null inside it.
                sSQL &= " LEFT JOIN (" & vbNewLine
                sSQL &= "   SELECT WMS_PackageLine.Quantity" & vbNewLine
                sSQL &= "    , WMS_PackageLine.PackageID" & vbNewLine
                sSQL &= "    , WMS_Package.PalletNo" & vbNewLine
                sSQL &= "    , WMS_PackageLine.ProductID " & vbNewLine
                sSQL &= "    , WMS_PackageLine.SerialBatch" & vbNewLine
                sSQL &= "    , WMS_PackageLine.GradeID " & vbNewLine
                sSQL &= "    , WMS_Package.PrincipalID" & vbNewLine
                sSQL &= "    , WMS_Package.WarehouseID" & vbNewLine
                sSQL &= "    , WMS_PackageLine.UseByDate" & vbNewLine
                sSQL &= "    , WMS_PackageLine.MfgDate" & vbNewLine
                sSQL &= "    , WMS_Package.BinLocationID " & vbNewLine
                sSQL &= "   FROM WMS_Package" & vbNewLine
                sSQL &= "   LEFT JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID" & vbNewLine
                sSQL &= "   WHERE WMS_Package.PrincipalID = " & lPrincipalID & " AND WMS_Package.WarehouseID = " & lWarehouseID & vbNewLine
                sSQL &= " AND WMS_Package.IsDespatched = 0 AND WMS_PackageLine.ProductID = " & lProductID & vbNewLine
                ' A package line matches a bin row only when principal, warehouse, bin, product,
                ' batch and grade agree and both dates agree, with two nulls counting as equal. A
                ' bin holding two packages of the same batch therefore appears twice, once per
                ' line.
                sSQL &= " ) AS PackageLines ON PackageLines.PrincipalID = WMS_ProdWHBatchBin.PrincipalID"
                sSQL &= " AND PackageLines.WarehouseID = WMS_ProdWHBatchBin.WarehouseID " & vbNewLine
                sSQL &= " AND PackageLines.BinLocationID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
                sSQL &= " AND PackageLines.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
                sSQL &= " AND PackageLines.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
                sSQL &= " AND PackageLines.GradeID = WMS_ProdWHBatchBin.GradeID " & vbNewLine
                sSQL &= " AND (PackageLines.UseByDate = WMS_ProdWHBatchBin.UseByDate OR"
                sSQL &= "  (PackageLines.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) " & vbNewLine
                sSQL &= " AND (PackageLines.MfgDate = WMS_ProdWHBatchBin.MfgDate "
                sSQL &= " OR (PackageLines.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL))" & vbNewLine
            End If
            sSQL &= " WHERE [WMS_ProdWHBatchBin].[PrincipalID] = " & lPrincipalID & vbNewLine
            sSQL &= " AND [WMS_ProdWHBatchBin].[ProductID] = " & lProductID & vbNewLine
            sSQL &= " AND [WMS_ProdWHBatchBin].[WarehouseID] = " & lWarehouseID & vbNewLine
            ' An empty batch number leaves every batch of the product in the result.
            If sBatchNo <> "" Then
                sSQL &= " AND [WMS_ProdWHBatchBin].[Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(sBatchNo) & vbNewLine
            End If

            ' Users who are not super users do not see stock in work-in-progress bins.
            If typConnection.chlHandler.SecurityObject.IsSuperUser = False Then
                sSQL &= " AND WMS_BinLocation.BinTypeID <> " & clsBinLocationTypeVar.GetID(BinLocationType.WorkInProgress, typConnection) & vbNewLine
            End If

            ' SQL Server cannot use SELECT aliases in WHERE, so this tests a table's stored SOHQty
            ' column rather than the package-adjusted [SOHQty] computed above. Bins whose stored
            ' quantity is zero are dropped.
            sSQL &= " AND [SOHQty] <> 0 " & vbNewLine

            dtsStock = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsStock) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' SetDefault runs before the split. SeparateLooseItems reads PackageID through Val
                ' of its text, so a null and a zero both count as no package.
                gcmlFunction.SetDefault(dtsStock, "")
                If bHavePackages = True Then
                    SeparateLooseItems(dtsStock, typConnection)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsStock
    End Function
    ''' <summary>
    ''' Appends one loose row per packaged bin whose package lines do not account for all its stock.
    ''' Example: a bin with OrigSOHQty 100 and package lines of 30 and 50 yields two rows. Their
    ''' total of 80 differs from 100, so a copy with PackageID 0 and quantity 20 is added. If the
    ''' lines total 120, the added row carries -20; if they total exactly 100, nothing is added.
    ''' </summary>
    Private Shared Sub SeparateLooseItems(ByVal dtsStock As DataSet, ByVal typConnection As clsConnectionVars)
        Try
            Dim dtv As New DataView(dtsStock.Tables(0))
            Dim decLooseItems As Decimal
            Dim arlRows As New List(Of DataRow)
            Dim lID As Long
            ' Sorting by ID groups the rows of one bin together, so each bin is examined once, on
            ' its first row. lID starting at 0 marks that no group has been seen yet.
            dtv.Sort = "ID"

            For i As Integer = 0 To dtv.Count - 1
                With dtv(i)
                    If .Item("ID") <> lID Then
                        lID = .Item("ID")
                        ' The join gives a bin either a single unpackaged row or one row per
                        ' package line, so the first row of the group decides for all of them.
                        If Val(.Item("PackageID").ToString) > 0 Then
                            decLooseItems = GetTotalPackageQty(dtsStock, lID, typConnection)
                            If decLooseItems <> .Item("OrigSOHQty") Then
                                ' New rows are gathered in a list and only added after the loop.
                                ' The DataView tracks its table, so adding a row here would insert
                                ' it into the sorted view and shift the positions the index loop
                                ' relies on.
                                arlRows.Add(GetLooseItemRow(dtv, i, .Item("OrigSOHQty") - decLooseItems, typConnection))
                            End If
                        End If
                    End If
                End With
            Next
            For i As Integer = 0 To arlRows.Count - 1
                dtsStock.Tables(0).Rows.Add(arlRows(i))
            Next
            ' AcceptChanges marks the appended loose rows as unchanged, so the returned set
            ' carries no pending changes.
            dtsStock.AcceptChanges()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a detached row that copies every column of the view row at iRow, then turns it into a
    ''' loose-stock row: no package, no pallet, and decQuantity as both current and resulting
    ''' quantity. The row is not added to the table here; the caller adds it. On an exception the
    ''' function falls through and returns Nothing.
    ''' </summary>
    Private Shared Function GetLooseItemRow(ByVal dtvStock As DataView, ByVal iRow As Integer, ByVal decQuantity As Decimal, ByVal typConnection As clsConnectionVars) As DataRow
        Try
            Dim dtrNewRow As DataRow
            dtrNewRow = dtvStock.Table.NewRow
            For i As Integer = 0 To dtvStock.Table.Columns.Count - 1
                dtrNewRow(i) = dtvStock(iRow)(i)
            Next
            dtrNewRow("PackageID") = 0
            dtrNewRow("PalletNo") = ""
            dtrNewRow("SOHQty") = decQuantity
            dtrNewRow("ResultQty") = decQuantity
            Return dtrNewRow
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sums SOHQty over every row with the given bin ID through a separate filtered view, leaving
    ''' the sort on the caller's view untouched. It is called before any loose row for that bin
    ''' exists, so the sum covers only package line quantities. On an exception it returns 0.
    ''' </summary>
    Private Shared Function GetTotalPackageQty(ByVal dtsStock As DataSet, ByVal lProdWHBatchBinID As Long, ByVal typConnection As clsConnectionVars) As Decimal
        Try
            Dim decTotalPackageQty As Decimal
            Dim dtvStock As New DataView(dtsStock.Tables(0))
            dtvStock.RowFilter = "ID = " & lProdWHBatchBinID
            For i As Integer = 0 To dtvStock.Count - 1
                decTotalPackageQty += dtvStock(i)("SOHQty")
            Next
            Return decTotalPackageQty
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Totals SOHQty over every batch and bin of the product in the warehouse, with none of the
    ''' package, bin-type or zero filters that GetStockHolding applies. When the result is reported
    ''' empty or as an error, or an exception is caught, the function ends without a Return and the
    ''' caller receives 0.
    ''' </summary>
    Public Shared Function GetProductSOHQty(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal lWarehouseID As Long, _
                                            ByVal typConnection As clsConnectionVars) As Decimal
        Try
            Dim dtsSOH As DataSet
            Dim sSQL As String = ""
            sSQL = " SELECT SUM([SOHQty]) AS [SOHQty] "
            sSQL &= " FROM [WMS_ProdWHBatchBin] "
            sSQL &= " WHERE [PrincipalID] = " & lPrincipalID
            sSQL &= " AND [ProductID] = " & lProductID
            sSQL &= " AND [WarehouseID] = " & lWarehouseID
            dtsSOH = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSOH)
                Case DBConnector.TrueFalseErrorType.False
                    Return gcmlFunction.GetValue(dtsSOH.Tables(0).Rows(0)("SOHQty").ToString, 6)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an empty, typed table named Table whose column names are all among those
    ''' GetStockHolding returns, for use before any stock has been read. SetDefault is applied the
    ''' same way as to a loaded result.
    ''' </summary>
    Public Shared Function GetDefaultDataset(ByVal typConnection As clsConnectionVars) As DataSet
        Dim dtsData As New DataSet
        Try
            dtsData.Tables.Add(New DataTable("Table"))
            With dtsData.Tables(0).Columns
                .Add("ID", GetType(Long))
                .Add("BinLocationID", GetType(Long))
                .Add("Serial_Batch", GetType(String))
                .Add("GradeID", GetType(Long))
                .Add("GradeCode", GetType(String))
                .Add("UseByDate", GetType(Date))
                .Add("MfgDate", GetType(Date))
                .Add("BinLocationCode", GetType(String))
                .Add("BinLocationDesc", GetType(String))
                .Add("SOHQty", GetType(Decimal))
                .Add("AlterQty", GetType(Decimal))
                .Add("ResultQty", GetType(Decimal))
                .Add("ReasonID", GetType(Long))
                .Add("ReasonCode", GetType(String))
                .Add("ReasonDesc", GetType(String))
                .Add("IsManualReason", GetType(Integer))
                .Add("Reference", (GetType(String)))
                .Add("InStockTake", (GetType(Integer)))
                .Add("PackageNumberID", GetType(Long))
                .Add("PackageID", GetType(Long))
                .Add("PalletNo", GetType(String))
            End With
            gcmlFunction.SetDefault(dtsData, "")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsData
    End Function

    ''' <summary>
    ''' For each transaction with a PackageID above zero, adds its Qty to the matching package line,
    ''' so a Qty of -5 lowers the line by 5. The line is found by package, product, grade and batch
    ''' plus both dates, and transactions without a package are skipped. The first failed statement
    ''' returns False at once, leaving earlier updates for the caller's transaction to commit or
    ''' roll back.
    ''' </summary>
    Public Shared Function UpdatePackages(ByVal typTransactions() As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            For i As Integer = 0 To typTransactions.Count - 1
                If typTransactions(i).PackageID > 0 Then
                    With typTransactions(i)
                        sSQL = "UPDATE WMS_PackageLine "
                        sSQL &= " SET Quantity = Quantity + " & .Qty
                        sSQL &= " WHERE PackageID = " & .PackageID
                        sSQL &= " AND ProductID = " & .ProductID
                        sSQL &= " AND GradeID = " & .GradeID
                        sSQL &= " AND SerialBatch = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                        ' A Date left at its default falls in year 1, so Year 1 means no date and
                        ' is matched with IS NULL. This is the same null-equals-null rule the
                        ' package join in GetStockHolding uses.
                        If .UseByDate.Year > 1 Then
                            sSQL &= " AND UseByDate = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                        Else
                            sSQL &= " AND UseByDate IS NULL "
                        End If
                        If .MfgDate.Year > 1 Then
                            sSQL &= " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                        Else
                            sSQL &= " AND MfgDate IS NULL "
                        End If
                        If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                            Return False
                        End If
                    End With
                End If
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Posts a batch of stock transactions as one adjustment. Unless bWithinTxn is True, it opens
    ''' the transaction, commits on success and rolls back on any failure. With bWithinTxn True the
    ''' caller owns the transaction and only receives False. Each later step runs only while
    ''' blnReturn is still True, so the first failure skips everything after it. dteAdjustmentDate
    ''' and sProductCode are only passed on to the advice step.
    ''' </summary>
    Public Shared Function SaveStockAdjustment(ByVal typStockTransaction() As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars, _
                                               Optional ByVal bCreateJalnetroStockAdvice As Boolean = False, Optional ByVal dteAdjustmentDate As Date = Nothing, _
                                               Optional ByVal sProductCode As String = "", Optional ByVal bWithinTxn As Boolean = False, _
                                               Optional ByVal bUpdatePackages As Boolean = True) As Boolean
        Try
            Dim blnReturn As Boolean
            Dim bNegStockAllowed As Boolean = False

            Dim typDefault As New clsDefaultValueVar(typConnection, "STOCK_ADJUSTMENTS")
            Dim typAdjustmentHeader As New cls_WMS_StockAdjustment
            If bWithinTxn = False Then
                blnReturn = typConnection.dbcConnector.BeginTransaction
                If blnReturn = False Then Return blnReturn
            End If

            ' Negative stock is allowed only when the STOCKADJ_ALLOW_NEGATIVE default, read as a
            ' number, equals the value clsYesNoVar gives for Yes. The flag is passed to
            ' UpdateStockLevels.
            bNegStockAllowed = Val(typDefault.GetValue("STOCKADJ_ALLOW_NEGATIVE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes)

            ' The header must be inserted first, because InsertWMS_StockAdjustment writes the new
            ' identity into typAdjustmentHeader.ID, which the loop below and
            ' SaveStockAdjustmentLines both need.
            typAdjustmentHeader = PopulateAdjustmentHeader(typStockTransaction, typConnection)
            blnReturn = InsertWMS_StockAdjustment(typAdjustmentHeader, typConnection)
            If blnReturn Then
                'Set the Reference ID onto the StockPosting for the insert function below
                'WMS_StockTransaction will then contain the correct Reference ID
                For Each typTran As cls_WMS_StockTransaction In typStockTransaction
                    typTran.ReferenceID = typAdjustmentHeader.ID
                Next
            End If
            If blnReturn Then
                blnReturn = clsStockTransaction.InsertStockTransactions(typStockTransaction.ToList, typConnection)
            End If
            If blnReturn Then
                blnReturn = clsProductWarehouseBatchBin.UpdateStockLevels(typStockTransaction, typConnection, _
                                                                        bNegStockAllowed, False)
            End If
            ' Passing bUpdatePackages as False leaves package line quantities untouched while
            ' stock levels still change.
            If blnReturn And bUpdatePackages = True Then
                blnReturn = UpdatePackages(typStockTransaction, typConnection)
            End If
            If blnReturn Then
                If bCreateJalnetroStockAdvice = True Then
                    ' One advice is created per transaction, stopping at the first that fails.
                    ' That failure then skips saving the lines and leads to a rollback when this
                    ' method owns the transaction.
                    For i As Integer = 0 To typStockTransaction.Length - 1
                        With typStockTransaction(i)
                            blnReturn = clsGMStockTransactionAdvice.AddStockAdjustAdvice(dteAdjustmentDate, .TransactionQty, _
                                                                                        ._ReasonDesc, sProductCode, .Reference, typConnection)
                            If blnReturn = False Then Exit For
                        End With
                    Next
                End If
            End If

            If blnReturn = True Then
                blnReturn = clsStockAdjustmentLine.SaveStockAdjustmentLines(typStockTransaction.ToList, typAdjustmentHeader.ID, typConnection)
            End If

            If bWithinTxn = False Then
                If blnReturn = True Then
                    blnReturn = typConnection.dbcConnector.CommitTransaction
                End If
                ' A rollback follows a failed commit as well as a failed step. The connector's
                ' error is reported only when it holds one.
                If blnReturn = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If

            Return blnReturn
        Catch ex As Exception
            ' An exception rolls back only when this method began the transaction; inside a
            ' caller's transaction the rollback is left to the caller.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the header from the first transaction's date, user and principal. Product and
    ''' warehouse are kept only when every transaction shares them, otherwise they become 0:
    ''' products 5, 5 and 7 give ProductID 0. An empty array throws on typTransaction(0), which is
    ''' caught and reported, and a header with default values is returned.
    ''' </summary>
    Private Shared Function PopulateAdjustmentHeader(ByVal typTransaction() As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As cls_WMS_StockAdjustment
        Dim typReturnAdjustment As New cls_WMS_StockAdjustment
        Try
            Dim lProductID As Long = typTransaction(0).ProductID
            Dim lWarehouseID As Long = typTransaction(0).WarehouseID
            For Each typTran1 As cls_WMS_StockTransaction In typTransaction
                If typTran1.ProductID <> lProductID Then lProductID = 0
                If typTran1.WarehouseID <> lWarehouseID Then lWarehouseID = 0
            Next

            With typReturnAdjustment
                .WarehouseID = lWarehouseID
                .AdjustmentDate = typTransaction(0).DocumentDate
                .CreatedByID = typTransaction(0).UserID
                .PrincipalID = typTransaction(0).PrincipalID
                ' DateCreated is set here, but GetSQL_Insert_WMS_StockAdjustment writes the
                ' server's GetDate() instead of this value.
                .DateCreated = Now
                .ProductID = lProductID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturnAdjustment
    End Function

    ''' <summary>
    ''' Maps each row of the first table to a cls_WMS_StockAdjustment. Null dates are skipped and
    ''' keep the object's defaults, while other columns are converted directly. An empty result
    ''' gives an empty list, an error result is reported and also gives an empty list, and an
    ''' exception mid-loop returns the objects mapped so far.
    ''' </summary>
    Public Shared Function Populate_WMS_StockAdjustmentList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_StockAdjustment)
        Dim lstWMS_StockAdjustment As New List(Of cls_WMS_StockAdjustment)
        Try
            Dim enuErrorType As DBConnector.TrueFalseErrorType
            enuErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case enuErrorType
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    For Each dtrDataflow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typWMS_StockAdjustment As New cls_WMS_StockAdjustment
                        typWMS_StockAdjustment.ID = CLng(dtrDataflow("ID"))
                        typWMS_StockAdjustment.AdjustmentNo = dtrDataflow("AdjustmentNo").ToString
                        typWMS_StockAdjustment.WarehouseID = CLng(dtrDataflow("WarehouseID"))
                        If IsDBNull(dtrDataflow("AdjustmentDate")) = False Then typWMS_StockAdjustment.AdjustmentDate = CDate(dtrDataflow("AdjustmentDate"))
                        If IsDBNull(dtrDataflow("DateCreated")) = False Then typWMS_StockAdjustment.DateCreated = CDate(dtrDataflow("DateCreated"))
                        typWMS_StockAdjustment.CreatedByID = CLng(dtrDataflow("CreatedByID"))
                        typWMS_StockAdjustment.PrincipalID = CLng(dtrDataflow("PrincipalID"))
                        typWMS_StockAdjustment.ProductID = CLng(dtrDataflow("ProductID"))
                        If IsDBNull(dtrDataflow("ActualAdjustmentDate")) = False Then typWMS_StockAdjustment.ActualAdjustmentDate = CDate(dtrDataflow("ActualAdjustmentDate"))

                        'Add to list here
                        lstWMS_StockAdjustment.Add(typWMS_StockAdjustment)
                    Next
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstWMS_StockAdjustment
    End Function

    Public Shared Function InsertWMS_StockAdjustment(ByVal typWMS_StockAdjustment As cls_WMS_StockAdjustment, ByVal typConnection As clsConnectionVars) As Boolean
        Dim success As Boolean = False
        Try
            Dim strSQL As String = ""
            Dim StockAdjustmentPrefix As String = clsWarehouse.GetOrderNumberPrefix_IfUsed(typWMS_StockAdjustment.WarehouseID, typConnection)

            strSQL &= "DECLARE @AdjustmentNo as nvarchar(20)" & vbCrLf
            strSQL &= "SET @AdjustmentNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "STOCK_ADJUSTMENT", StockAdjustmentPrefix, "", True, "", 0, False) & ")" & vbCrLf

            strSQL &= GetSQL_Insert_WMS_StockAdjustment(typWMS_StockAdjustment, typConnection)
            success = typConnection.dbcConnector.ExecTransaction(strSQL)
            If success = True Then typWMS_StockAdjustment.ID = typConnection.dbcConnector.Identity

        Catch ex As Exception
            ' On an exception it rolls back the connection's current transaction itself, whether
            ' or not this call opened it, and returns False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return success
    End Function
    Public Shared Function GetSQL_Insert_WMS_StockAdjustment(ByVal typWMS_StockAdjustment As cls_WMS_StockAdjustment, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            Dim typStockAdjustment As cls_WMS_StockAdjustment
            typStockAdjustment = typWMS_StockAdjustment

            strSQL = " INSERT INTO [WMS_StockAdjustment] "
            strSQL &= " ( "
            strSQL &= "  [AdjustmentNo] "
            strSQL &= ", [WarehouseID] "
            strSQL &= ", [AdjustmentDate] "
            strSQL &= ", [DateCreated] "
            strSQL &= ", [CreatedByID] "
            strSQL &= ", [PrincipalID] "
            strSQL &= ", [ProductID] "
            strSQL &= ", [ActualAdjustmentDate] "
            strSQL &= " ) "
            strSQL &= " VALUES "
            strSQL &= " ( "
            strSQL &= "  @AdjustmentNo "
            strSQL &= ", " & typStockAdjustment.WarehouseID
            strSQL &= ", " & typConnection.dbcConnector.Date2SQL(typStockAdjustment.AdjustmentDate)
            strSQL &= ", GetDate() "
            strSQL &= ", " & typStockAdjustment.CreatedByID
            strSQL &= ", " & typStockAdjustment.PrincipalID
            strSQL &= ", " & typStockAdjustment.ProductID

            ' When posting per product, use the data-time for current time instead of time zero of the day      
            If typStockAdjustment.AdjustmentDate.Date = Today Then
                ' Today is read from the client clock, while GetDate() stamps the server's current
                ' time.
                strSQL &= ",  GetDate()"
            Else
                ' For any other date, past or future, ActualAdjustmentDate is the end of that day
                ' from DateEndofDay. An adjustment dated three days back is therefore stamped at
                ' the close of that day rather than at time zero.
                strSQL &= ",  " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(typStockAdjustment.AdjustmentDate, typConnection))
            End If

            strSQL &= " ) "
        Catch ex As Exception
            ' On failure the text becomes a call to the LogCriticalError procedure with this
            ' method's name, so a caller that executes it runs that call instead of an insert.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after the FROM, so it must begin with a space and a keyword
    ''' such as WHERE. The default empty string selects every adjustment.
    ''' </summary>
    Public Shared Function GetSQL_WMS_StockAdjustment(ByVal typConnection As clsConnectionVars, _
                                                        Optional ByVal sCondition As String = "") As String
        Dim strSQL As String
        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [AdjustmentNo] "
            strSQL &= ", [WarehouseID] "
            strSQL &= ", [AdjustmentDate] "
            strSQL &= ", [DateCreated] "
            strSQL &= ", [CreatedByID] "
            strSQL &= ", [PrincipalID] "
            strSQL &= ", [ProductID] "
            strSQL &= ", [ActualAdjustmentDate] "
            strSQL &= " FROM [WMS_StockAdjustment] "
            strSQL &= sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' The string argument makes this call resolve to the search-clause overload below. An unknown
    ''' ID yields a new, empty cls_WMS_StockAdjustment rather than Nothing.
    ''' </summary>
    Public Shared Function GetWMS_StockAdjustment(ByVal lWMS_StockAdjustmentID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_StockAdjustment
        Dim typWMS_StockAdjustment As New cls_WMS_StockAdjustment
        Try
            typWMS_StockAdjustment = GetWMS_StockAdjustment(" WHERE [ID] = " & lWMS_StockAdjustmentID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_StockAdjustment
    End Function
    ''' <summary>
    ''' Returns the first mapped row only. Without an ORDER BY in sSearchClause, which row comes
    ''' first among several matches is up to the server. No match, a failed query or an exception
    ''' all give a new, empty object.
    ''' </summary>
    Public Shared Function GetWMS_StockAdjustment(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_StockAdjustment

        Try
            Dim lstWMS_StockAdjustments As List(Of cls_WMS_StockAdjustment)
            Dim sSQL As String

            sSQL = GetSQL_WMS_StockAdjustment(typConnection, sSearchClause)

            lstWMS_StockAdjustments = Populate_WMS_StockAdjustmentList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If lstWMS_StockAdjustments.Count > 0 Then
                Return lstWMS_StockAdjustments(0)
            Else
                Return New cls_WMS_StockAdjustment
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return New cls_WMS_StockAdjustment
        End Try

    End Function
#Region "Implementing the interface"
    ''' <summary>
    ''' This instance member is required by iGetDetails, unlike the shared methods above. It
    ''' delegates the lookup to clsCommonFunctions.GetDetail against WMS_StockAdjustment, passing
    ''' AdjustmentNo in two column positions along with the search field eSearch.
    ''' </summary>
    Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, _
                        ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, _
                        ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Return (clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "WMS_StockAdjustment", _
                        "AdjustmentNo", "AdjustmentNo", _
                        False, "", chlHandler, ""))
    End Function
#End Region
End Class
