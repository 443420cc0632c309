' Loads and saves stock movement lines by building SQL text and running it through
' typConnection.dbcConnector, with errors reported through typConnection.chlHandler.Err_Handler
' instead of being thrown. Reads go from GetStockMovementLine or GetStockMovementLines into
' GetSQL_StockMovementLine, then GetDataSet, then Populate_StockMovementLine or the AvailQty
' recalculation. SaveStockMovementLines first runs the rollback batch, which releases committed
' quantities and deletes the movement's existing lines. It then inserts each line and its batch
' details one by one, all through ExecTransaction. Field values and conditions are joined into the
' SQL as plain text, so callers pass already formatted clauses.
Imports CentralHandlerLibrary

Public Class clsStockMovementLine

    ''' <summary>
    ''' Copies row iRow of the view into a new cls_StockMovementLine. If the view has no table, or
    ''' has iRow rows or fewer, the object is returned with its default values. A value that fails
    ''' to convert (for example DBNull into a numeric property) is caught, reported and leaves the
    ''' object partly filled. TraceabilityID and Productcode exist only in the SELECT built by
    ''' GetSQL_StockMovementLine, so the view must come from that query.
    ''' </summary>
    Public Shared Function Populate_StockMovementLine(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_StockMovementLine
        Dim objStockMvtLine As New cls_StockMovementLine
        Try
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                ' No exception exists on this path, so the connector's last error is passed to the
                ' handler instead.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' With the default iRow of 0, an empty view (Count 0) skips filling and returns a
                ' blank object.
                If dtvView.Count > iRow Then
                    With dtvView(iRow)
                        objStockMvtLine.ID = .Item("ID")
                        objStockMvtLine.ProductID = .Item("ProductID")
                        objStockMvtLine.UOMID = .Item("UOMID")
                        objStockMvtLine.TransferQty = .Item("TransferQty")
                        objStockMvtLine.SOHQuantity = .Item("SOHQuantity")
                        objStockMvtLine.StockMovementID = .Item("StockMovementID")
                        ' The SELECT returns ISNULL(ToProductID, ProductID) here, so a line with
                        ' no target product reads back with its own ProductID.
                        objStockMvtLine.ToProductID = .Item("ToProductID")
                        objStockMvtLine.ProductCost = .Item("ProductCost")
                        objStockMvtLine._TraceabilityID = .Item("TraceabilityID")
                        ' DataTable column lookup falls back to a case-insensitive match, so
                        ' "Productcode" finds the ProductCode alias produced by the multilingual
                        ' field statement.
                        objStockMvtLine._ProductCode = .Item("Productcode").ToString
                    End With
                End If
            End If
        Catch excInput As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excInput, MsgBoxStyle.Critical)
        End Try
        Return objStockMvtLine
    End Function ' Populate_StockMovementLine

    ''' <summary>
    ''' Returns True only when ExecSQL succeeds. A failed statement or an exception is reported and
    ''' gives False, so callers must check the result.
    ''' </summary>
    Public Shared Function UpdateStockMovementLine(ByVal typStockMovementLine As cls_StockMovementLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_StockMovementLine(typStockMovementLine, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excInput As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excInput, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function ' Update

    ''' <summary>
    ''' bWithinTransaction picks ExecTransaction, so the insert joins the connector's current
    ''' transaction, or ExecSQL, which runs it on its own. Either way a failure is reported and
    ''' False is returned. The new row's identity is not read here.
    ''' </summary>
    Public Shared Function InsertStockMovementLine(ByVal typStockMovementLine As cls_StockMovementLine, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_StockMovementLine(typStockMovementLine, typConnection)
            If bWithinTransaction = True Then
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bReturn = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
                Return bReturn
            Else
                If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                    bReturn = True
                Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch excInput As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excInput, MsgBoxStyle.Critical)
        End Try
        Return bReturn

    End Function ' Insert


    ''' <summary>
    ''' ID is left out of the column list, so the database assigns it. _TraceabilityID and
    ''' _ProductCode are read-only values from the SELECT and are never written.
    ''' </summary>
    Public Shared Function GetSQL_Insert_StockMovementLine(ByVal typStockMovementLine As cls_StockMovementLine, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try

            With typStockMovementLine
                strSQL = " INSERT INTO [StockMovementLine] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [ProductID] "
                strSQL = strSQL & ", [UOMID] "
                strSQL = strSQL & ", [TransferQty] "
                strSQL = strSQL & ", [SOHQuantity] "
                strSQL = strSQL & ", [StockMovementID] "
                strSQL = strSQL & ",  [ToProductID] "
                strSQL = strSQL & ", [ProductCost] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                ' Each property is joined using VB's default string conversion with no quoting, so
                ' every value must be numeric and non-empty to keep the VALUES list valid.
                strSQL = strSQL & "  " & .ProductID
                strSQL = strSQL & ", " & .UOMID
                strSQL = strSQL & ", " & .TransferQty
                strSQL = strSQL & ", " & .SOHQuantity
                strSQL = strSQL & ", " & .StockMovementID
                strSQL = strSQL & ", " & .ToProductID
                strSQL = strSQL & ", " & .ProductCost
                strSQL = strSQL & " ) "
            End With
        Catch excInput As Exception
            ' On any exception the returned text becomes a call to LogCriticalError, so a caller
            ' that runs the result logs the failure instead of inserting. The other GetSQL_
            ' builders in this class use the same fallback.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excInput, MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function ' InsertSQL

    ''' <summary>
    ''' Overwrites all seven stored columns of the row whose ID matches .ID. Any property left at
    ''' its default is written as that default.
    ''' </summary>
    Public Shared Function GetSQL_Update_StockMovementLine(ByVal typStockMovementLine As cls_StockMovementLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typStockMovementLine
                sSQL = " UPDATE [StockMovementLine] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [ProductID] = " & .ProductID
                sSQL = sSQL & ", [UOMID] = " & .UOMID
                sSQL = sSQL & ", [TransferQty] = " & .TransferQty
                sSQL = sSQL & ", [SOHQuantity] = " & .SOHQuantity
                sSQL = sSQL & ", [StockMovementID] = " & .StockMovementID
                sSQL = sSQL & ", [ToProductID] = " & .ToProductID
                sSQL = sSQL & ", [ProductCost] = " & .ProductCost
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch excInput As Exception
            ' The same LogCriticalError fallback applies here, so UpdateStockMovementLine would
            ' run the logging call rather than an update.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excInput, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function ' UpdateSQL

    ''' <summary>
    ''' The inner query is wrapped as a derived table, also named StockMovementLine. That lets
    ''' sCondition use computed aliases such as AvailQty or ProductCode and unqualified columns such
    ''' as StockMovementID. sCondition is appended verbatim, so it must be empty or begin with WHERE
    ''' (or another clause valid after a FROM item).
    ''' </summary>
    Public Shared Function GetSQL_StockMovementLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try

            strSQL = " SELECT * FROM ("
            strSQL = strSQL & " SELECT "

            strSQL = strSQL & "  [StockMovementLine].[ID] "

            strSQL = strSQL & ", [StockMovementLine].[ProductID] "

            strSQL = strSQL & ", [StockMovementLine].[UOMID] "

            strSQL = strSQL & ", [StockMovementLine].[TransferQty] "

            strSQL = strSQL & ", [StockMovementLine].[SOHQuantity] "

            strSQL = strSQL & ", [StockMovementLine].[StockMovementID] "

            strSQL = strSQL & ", ISNULL([StockMovementLine].[ToProductID],[StockMovementLine].[ProductID]) AS ToProductID "
            strSQL = strSQL & ", [StockMovementLine].[ProductCost] "

            'Multilingual Code-----------------------------------------------
            strSQL = strSQL & "," & typConnection.chlHandler.GenerateMLFieldStatement("Code", "Product", "Product_ML", "ProductCode")
            strSQL = strSQL & typConnection.chlHandler.GenerateMLFieldStatement("LongDescription", "Product", "Product_ML", "ProductDesc")
            strSQL = strSQL & typConnection.chlHandler.GenerateMLFieldStatement("ShortDescription", "Product", "Product_ML", "ProductShortDesc")
            strSQL = strSQL & typConnection.chlHandler.GenerateMLFieldStatement("Code", "UOMParam", "UOMParam_ML", "UOMCode")
            strSQL = strSQL & typConnection.chlHandler.GenerateMLFieldStatement("Code", "UOMParam", "UOMParam_ML", "UOMDesc")
            '----------------------------------------------------------------------------

            strSQL = strSQL & "  [Product].[TraceabilityID] "

            ' OrigProductID and OrigSOHQuantity repeat the stored values under separate names, so
            ' a row edited later in the DataSet still carries what the database held.
            strSQL = strSQL & ", [StockMovementLine].[ProductID] AS [OrigProductID] "
            strSQL = strSQL & ", [SOHQuantity] AS [OrigSOHQuantity] "


            'stock availability
            strSQL = strSQL & ", ([WMS_ProdWH].[SOHQty] - [WMS_ProdWH].[CommittedQty] - [WMS_ProdWH].[MFGCommittedQty]) AS AvailQty "
            strSQL = strSQL & ", WMS_ProdWH.BinLocationID "

            strSQL = strSQL & ", ToProdWH.BinLocationID AS ToBinLocationID "
            strSQL = strSQL & " FROM [StockMovementLine] "

            strSQL = strSQL & " LEFT JOIN [StockMovement] ON [StockMovement].[ID] = [StockMovementLine].[StockMovementID] "

            strSQL = strSQL & " LEFT JOIN [Product] ON [Product].[ID] = [StockMovementLine].[ProductID] "
            'Multilingual code----------------------------------------------------------
            strSQL = strSQL & " LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] "
            ' Product_ML rows are limited to sysInfo.CurrentLanguageID inside the join condition,
            ' so a product with no translation still returns with NULL multilingual fields.
            strSQL = strSQL & " AND [Product_ML].[LanguageID] = " & sysInfo.CurrentLanguageID

            strSQL = strSQL & " LEFT JOIN [Product] TOPROD ON [TOPROD].[ID] = [StockMovementLine].[ToProductID] "

            strSQL = strSQL & " LEFT JOIN [Product_ML] TOPROD_ML ON [TOPROD_ML].[ProductID] = [TOPROD].[ID] "
            strSQL = strSQL & " AND [TOPROD_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            '--------------------------------------------------------------------------------


            strSQL = strSQL & " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON "
            ' StockMovementLine.UOMID refers to a ProdAltUOM row, not to the unit parameter
            ' itself. The Param row for the unit is reached through ProductUOM.UOMID.
            strSQL = strSQL & " [ProductUOM].[ID] = [StockMovementLine].[UOMID]"


            strSQL = strSQL & " LEFT JOIN [Param] AS [UOMParam] ON [UOMParam].[ID] = [ProductUOM].[UOMID] "
            strSQL = strSQL & " LEFT JOIN [Param_ML] AS [UOMParam_ML] ON "
            strSQL = strSQL & " [UOMParam_ML].[ParamID] = [UOMParam].[ID]"
            strSQL = strSQL & " AND [UOMParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID

            ' The stock row is matched on product, the movement's FromWarehouseID and its
            ' PrincipalID. The join is LEFT, so a product with no stock row there yields NULL
            ' AvailQty and BinLocationID.
            strSQL = strSQL & " LEFT JOIN [WMS_ProdWH] ON [StockMovementLine].[ProductID] = [WMS_ProdWH].[ProductID] "
            strSQL = strSQL & " AND [WMS_ProdWH].[WarehouseID] = [StockMovement].[FromWarehouseID] "
            strSQL = strSQL & " AND [WMS_ProdWH].[PrincipalID] = [StockMovement].[PrincipalID] "

            ' The destination bin is looked up by the line's ProductID, not ToProductID, at the
            ' movement's ToWarehouseID.
            strSQL = strSQL & " LEFT JOIN WMS_ProdWH AS ToProdWH ON ToProdWH.ProductID = StockMovementLine.Productid "
            strSQL = strSQL & " AND ToProdWH.WarehouseID = StockMovement.ToWarehouseID "
            strSQL = strSQL & " AND ToProdWH.PrincipalID = StockMovement.PrincipalID "

            strSQL = strSQL & " ) AS [StockMovementLine] "

            strSQL = strSQL & sCondition
        Catch excInput As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excInput, MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function

    ''' <summary>
    ''' Builds a batch of statements that undoes the commitments of movement lStockMovementID. It
    ''' first lowers WMS_ProdWH.CommittedQty, then lowers the undated, unbatched WMS_ProdWHBatch
    ''' row, then appends the batch detail rollback, and finally deletes the lines unless
    ''' bDoNotDelete is set. Both updates take the warehouse from StockMovement.FromWarehouseID in
    ''' the database; lWarehouseID is only passed on to the batch detail rollback.
    ''' </summary>
    Public Shared Function GetSQL_RollbackStockMovementLines(ByVal lWarehouseID As Long, ByVal lStockMovementID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotDelete As Boolean = False) As String
        Dim strSQL As String = ""
        Try
            strSQL = strSQL & "  UPDATE "
            strSQL = strSQL & " [WMS_ProdWH] " & vbNewLine
            strSQL = strSQL & " SET " & vbNewLine
            strSQL = strSQL & " [CommittedQty] = [CommittedQty] - [StockMovementLine].[SOHQuantity] " & vbNewLine
            strSQL = strSQL & " FROM " & vbNewLine
            strSQL = strSQL & "  ( " & vbNewLine
            strSQL = strSQL & "       [WMS_ProdWH] " & vbNewLine
            strSQL = strSQL & "   	INNER JOIN " & vbNewLine
            strSQL = strSQL & "        ( SELECT " & vbNewLine
            ' Lines are summed per product, warehouse and principal before the join. An UPDATE
            ' with FROM changes each target row only once even when several source rows match.
            ' Example: two lines of one product with SOHQuantity 5 and 3 become one row of 8, so
            ' CommittedQty 20 drops to 12 instead of 15 or 17.
            strSQL = strSQL & "            Sum([StockMovementLine].[SOHQuantity]) as SOHQuantity, " & vbNewLine
            strSQL = strSQL & " 		     [StockMovementLine].[ProductID], " & vbNewLine
            strSQL = strSQL & "            [StockMovement].[FromWarehouseID], " & vbNewLine
            strSQL = strSQL & "            [StockMovement].[PrincipalID] " & vbNewLine
            strSQL = strSQL & "          FROM " & vbNewLine
            strSQL = strSQL & "             [StockMovementLine] " & vbNewLine
            strSQL = strSQL & "  		     INNER JOIN " & vbNewLine
            strSQL = strSQL & "  		      [StockMovement] " & vbNewLine
            strSQL = strSQL & "  		     ON [StockMovement].[ID] = [StockMovementLine].[StockMovementID] " & vbNewLine
            strSQL = strSQL & " 		   WHERE [StockMovement].[ID] = " & lStockMovementID & vbNewLine
            strSQL = strSQL & " 		   GROUP BY [ProductID],[FromWarehouseID],[PrincipalID] " & vbNewLine
            strSQL = strSQL & " 	     ) AS [StockMovementLine] " & vbNewLine
            strSQL = strSQL & "  	    ON " & vbNewLine
            strSQL = strSQL & "  	    ( " & vbNewLine
            ' No vbNewLine follows here, but the next fragment starts with spaces, so the text
            ' stays valid.
            strSQL = strSQL & "  		   [WMS_ProdWH].[PrincipalID] = [StockMovementLine].[PrincipalID]"
            strSQL = strSQL & "  		   AND " & vbNewLine
            strSQL = strSQL & "  		   [StockMovementLine].[FromWarehouseID] = [WMS_ProdWH].[WarehouseID] " & vbNewLine
            strSQL = strSQL & "  		   AND " & vbNewLine
            strSQL = strSQL & "  		   [StockMovementLine].[ProductID] = [WMS_ProdWH].[ProductID] " & vbNewLine
            strSQL = strSQL & "       ) " & vbNewLine
            strSQL = strSQL & "  ) " & vbNewLine

            strSQL = strSQL & "  UPDATE "
            strSQL = strSQL & " [WMS_ProdWHBatch] " & vbNewLine
            strSQL = strSQL & " SET " & vbNewLine
            strSQL = strSQL & " [CommittedQty] = [CommittedQty] - [StockMovementLine].[SOHQuantity] " & vbNewLine
            strSQL = strSQL & " FROM " & vbNewLine
            strSQL = strSQL & "  ( " & vbNewLine
            strSQL = strSQL & "       [WMS_ProdWHBatch] " & vbNewLine
            strSQL = strSQL & "   	INNER JOIN " & vbNewLine
            strSQL = strSQL & "        ( SELECT " & vbNewLine
            strSQL = strSQL & "            Sum([StockMovementLine].[SOHQuantity]) as SOHQuantity, " & vbNewLine
            strSQL = strSQL & "             StockMovement.PrincipalID, "
            strSQL = strSQL & "             StockMovement.FromWarehouseID, "
            strSQL = strSQL & "             StockMovementLine.ProductID "
            strSQL = strSQL & "          FROM " & vbNewLine
            strSQL = strSQL & "             [StockMovementLine] " & vbNewLine
            strSQL = strSQL & " 	       INNER JOIN StockMovement ON StockMovement.ID = StockMovementLine.StockMovementID " & vbNewLine
            strSQL = strSQL & " 		   WHERE [StockMovementLine].[StockMovementID] = " & lStockMovementID & vbNewLine
            strSQL = strSQL & "          GROUP BY [ProductID] ,PrincipalID,FromWarehouseID " & vbNewLine
            strSQL = strSQL & " 	     ) AS [StockMovementLine] " & vbNewLine
            strSQL = strSQL & "  	    ON " & vbNewLine
            strSQL = strSQL & "  	    ( " & vbNewLine
            strSQL = strSQL & "  		   [WMS_ProdWHBatch].[PrincipalID] = [StockMovementLine].[PrincipalID] "
            strSQL = strSQL & "  		   AND [WMS_ProdWHBatch].[ProductID] = [StockMovementLine].[ProductID] "
            strSQL = strSQL & "  		   AND [WMS_ProdWHBatch].[WarehouseID] = [StockMovementLine].[FromWarehouseID] "
            ' Only the batch row with an empty Serial_Batch and no dates is adjusted. Rows for
            ' real batches are left to the batch detail rollback appended below.
            strSQL = strSQL & "  		   AND [WMS_ProdWHBatch].[Serial_Batch] = '' "
            strSQL = strSQL & "  		   AND [WMS_ProdWHBatch].[UseByDate] IS NULL "
            strSQL = strSQL & "  		   AND [WMS_ProdWHBatch].[MfgDate] IS NULL "
            strSQL = strSQL & "       ) " & vbNewLine
            strSQL = strSQL & "  ) " & vbNewLine

            ' The batch detail rollback is placed before the DELETE, because the two updates above
            ' read the same line rows the DELETE removes.
            strSQL = strSQL & clsStockMovementBatchDetail.GetSQL_RollbackStockMovementBatchDetail(lWarehouseID, lStockMovementID, typConnection)

            If bDoNotDelete = False Then
                ' The trailing blank lines keep the DELETE separate from any statement a caller
                ' appends after this text.
                strSQL = strSQL & " DELETE FROM [StockMovementLine] WHERE [StockMovementID] = " & lStockMovementID & vbNewLine & vbNewLine
            End If

        Catch excInput As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excInput, MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function ' Rollback

    ''' <summary>
    ''' Wraps the ID in a WHERE clause for the overload below. The outer query exposes the line's
    ''' own ID column, so this matches at most one row.
    ''' </summary>
    Public Shared Function GetStockMovementLine(ByVal lStockMovementLineID As Long, ByVal typConnection As clsConnectionVars) As cls_StockMovementLine
        Dim objStockMovementLine As New cls_StockMovementLine
        Try

            objStockMovementLine = GetStockMovementLine(" WHERE [ID] = " & lStockMovementLineID, typConnection)

        Catch excInput As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excInput, MsgBoxStyle.Critical)
        End Try
        Return objStockMovementLine
    End Function ' GetStockMovementLine

    ''' <summary>
    ''' sSearchClause goes straight into GetSQL_StockMovementLine, so it must include its own WHERE.
    ''' Only the first returned row is used.
    ''' </summary>
    Public Shared Function GetStockMovementLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_StockMovementLine
        Dim objStockMovementLine As New cls_StockMovementLine
        Try

            Dim strSQL As String = ""
            Dim dtsData As DataSet
            Dim dtvView As New DataView

            strSQL = GetSQL_StockMovementLine(typConnection, sSearchClause)

            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)
            ' On an Error result dtvView stays an empty DataView with no table, so
            ' Populate_StockMovementLine reports the connector error and returns a blank object.
            ' An empty but valid result gives a blank object without an error report.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) <> DBConnector.TrueFalseErrorType.Error Then
                dtvView = New DataView(dtsData.Tables(0))
            End If

            objStockMovementLine = Populate_StockMovementLine(dtvView, typConnection, 0)

        Catch excInput As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excInput, MsgBoxStyle.Critical)
        End Try
        Return objStockMovementLine
    End Function ' GetStockMovementLine

    ''' <summary>
    ''' Returns all lines of the movement with AvailQty recalculated per product and expressed in
    ''' each row's unit. Returns Nothing if an exception occurs. A query error is reported, but the
    ''' code then still falls through to the ID column setup.
    ''' </summary>
    Public Shared Function GetStockMovementLines(ByVal typStockMovement As cls_StockMovement, ByVal typConnection As clsConnectionVars) As DataSet

        Dim dtsStockMovementLines As DataSet
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_StockMovementLine(typConnection, "WHERE StockMovementID = " & typStockMovement.ID)
            dtsStockMovementLines = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsStockMovementLines) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            Else
                Call gcmlFunction.SetDefault(dtsStockMovementLines, "")
                Call gcmlFunction.MakeDefault(dtsStockMovementLines, "")

                Dim i As Integer
                Dim lProd As Long
                Dim lUOM As Long
                Dim dcAvailQty As Decimal
                Dim dvStockMovementLine As New DataView(dtsStockMovementLines.Tables(0))
                ' Sorting by ProductID puts rows of the same product next to each other. The loop
                ' can then handle each product once, when the ProductID differs from the last one
                ' seen.
                dvStockMovementLine.Sort = "ProductID"

                Dim dvUOM As New DataView(dtsStockMovementLines.Tables(0))
                ' dvUOM is filtered to one product at a time and sorted by UOMID. Rows sharing a
                ' unit then sit together, so each unit is converted only once per product.
                dvUOM.Sort = "UOMID"
                Dim j As Integer
                Dim dcProductAvailQty As Decimal
                For i = 0 To dvStockMovementLine.Count - 1
                    If dvStockMovementLine(i)("ProductID") <> lProd Then


                        lProd = dvStockMovementLine(i)("ProductID")
                        ' The starting point is the warehouse availability from the first row of
                        ' this product. It is the same on every row of that product because the
                        ' stock join ignores the line's UOM.
                        dcProductAvailQty = dvStockMovementLine(i)("AvailQty")

                        dvUOM.RowFilter = "ProductID = " & lProd
                        'Convert All qty to SOHUOM and add, get avail qty
                        For j = 0 To dvUOM.Count - 1
                            ' Adding back every SOHQuantity this movement already committed gives
                            ' the quantity open to these lines. Example: AvailQty 50 with two
                            ' lines of 10 and 4 gives 64 in stock-on-hand units.
                            dcProductAvailQty += dvUOM(j)("SOHQuantity")
                        Next

                        ' Resetting lUOM makes the first row of each product run a fresh
                        ' conversion, even when its UOMID equals the last unit of the previous
                        ' product.
                        lUOM = 0
                        For j = 0 To dvUOM.Count - 1
                            If lUOM <> dvUOM(j)("UOMID") Then
                                lUOM = dvUOM(j)("UOMID")
                                dcAvailQty = clsUnitOfMeasure.GetFromStockOnHandUOMQty(lUOM, dcProductAvailQty, typConnection)
                            End If
                            ' Writing through dvUOM updates the shared table row. Every row of the
                            ' product gets the pooled quantity converted into its own unit, not an
                            ' amount split between the lines.
                            dvUOM(j)("AvailQty") = dcAvailQty
                        Next


                    End If
                Next

                ' AcceptChanges clears the Modified state that the AvailQty writes set, so these
                ' computed values are not taken for user edits.
                dtsStockMovementLines.AcceptChanges()
            End If


            ' The ID column becomes auto-incrementing, seeded from the current tick count. Rows
            ' added to the DataSet afterwards get IDs from that large starting value instead of
            ' from a default.
            dtsStockMovementLines.Tables(0).Columns("ID").DefaultValue = Nothing
            dtsStockMovementLines.Tables(0).Columns("ID").AutoIncrement = True
            dtsStockMovementLines.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks

            Return dtsStockMovementLines


        Catch excInput As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excInput, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function ' GetStockMovementLines

    ''' <summary>
    ''' Replaces the movement's saved lines. It runs the rollback with deletion, then inserts every
    ''' line in StockMovementLines and saves its batch details, all through ExecTransaction.
    ''' Transaction begin, commit and rollback are not done here. It returns False at the first
    ''' failure, without calling Err_Handler, leaving earlier statements to the caller's transaction
    ''' handling.
    ''' </summary>
    Public Shared Function SaveStockMovementLines(ByVal typStockMovement As cls_StockMovement, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim i As Integer
            Dim sSQL As String = ""
            Dim bReturn As Boolean

            sSQL = GetSQL_RollbackStockMovementLines(typStockMovement.FromWarehouseID, typStockMovement.ID, typConnection, False)

            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturn = False Then
                Return False
            End If

            ' With an empty StockMovementLines array the loop is skipped and the result is the
            ' rollback's True.
            For i = 0 To typStockMovement.StockMovementLines.Length - 1
                With typStockMovement.StockMovementLines(i)
                    .StockMovementID = typStockMovement.ID
                    ' SOHQuantity is always recomputed from TransferQty in the line's UOMID, so
                    ' any value the caller put there is replaced before the insert.
                    .SOHQuantity = clsUnitOfMeasure.GetStockOnHandUOMQty(.UOMID, .TransferQty, typConnection)

                    sSQL = GetSQL_Insert_StockMovementLine(typStockMovement.StockMovementLines(i), typConnection)
                    bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If bReturn = False Then
                        Return False
                    End If

                    ' Identity is read right after this line's insert and before any other
                    ' statement, so the batch details below link to the new row.
                    .ID = typConnection.dbcConnector.Identity

                    Dim j As Integer
                    Dim lProductID As Long
                    Dim dcStockMovementQty As Decimal
                    Dim dcStockOnHandQty As Decimal


                    lProductID = typStockMovement.StockMovementLines(i).ProductID

                    For j = 0 To .BatchDetailLines.Count - 1
                        .BatchDetailLines(j).StockMovementID = typStockMovement.ID
                        .BatchDetailLines(j).StockMovementLineID = .ID
                        .BatchDetailLines(j).ProductID = lProductID

                        dcStockMovementQty = .BatchDetailLines(j).TransferQty
                        ' Batch quantities are in the parent line's UOMID, which each batch
                        ' detail takes as its own for SaveStockMovementBatches to convert.
                        .BatchDetailLines(j)._UOMID = .UOMID
                        ' Each batch detail's SOHQuantity is worked out from its own TransferQty,
                        ' using the same conversion as the parent line.
                        dcStockOnHandQty = clsUnitOfMeasure.GetStockOnHandUOMQty(.UOMID, dcStockMovementQty, typConnection)

                        .BatchDetailLines(j).SOHQuantity = dcStockOnHandQty
                    Next


                    ' Each line's batches are saved as soon as the line exists. A failure here
                    ' stops the remaining lines as well.
                    bReturn = clsStockMovementBatchDetail.SaveStockMovementBatches(.BatchDetailLines, typConnection)
                    If bReturn = False Then
                        Return False
                    End If

                End With
            Next


            ' Reaching here means every step succeeded, so this is True.
            Return bReturn
        Catch excInput As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excInput, MsgBoxStyle.Critical)
            ' Exceptions are reported and turned into False, matching the early failure returns
            ' above.
            Return False
        End Try
    End Function ' SaveStockMovementLines


End Class
