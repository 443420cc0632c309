''' <summary>
''' Loads, saves and moves the lines of a warehouse package, where each line is a product quantity
''' with its serial/batch, grade, dates and optional child package. Reads go through
''' GetSQL_WMS_PackageLine, and each returned row is mapped by Populate_WMS_PackageLine. Writes are
''' built as SQL text by the GetSQL_* functions, and the callers run that text through the
''' connector. SavePackageLines rewrites a package's lines by deleting them and upserting each one.
''' For each line it may then call TransferStock to post a paired negative and positive stock
''' transaction and update stock levels. Failures go to the connection's error handler, and the
''' functions return False, an empty object or an empty list.
''' </summary>
Public Class clsPackageLine

    ''' <summary>
    ''' Copies row iRow of the view into a new line object; iRow defaults to 0, so a single-row
    ''' lookup needs no index.
    ''' </summary>
    Public Shared Function Populate_WMS_PackageLine(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Long = 0) As cls_WMS_PackageLine
        Dim typWMS_PackageLine As New cls_WMS_PackageLine
        Try

            ' A missing view or table (as when GetWMS_PackageLine's query failed) reports the
            ' connector's last error and returns a blank line rather than throwing.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return typWMS_PackageLine
            End If

            With dtvView.Item(iRow)
                typWMS_PackageLine.ID = .Item("ID")
                typWMS_PackageLine.PackageID = .Item("PackageID")
                typWMS_PackageLine.ProductID = .Item("ProductID")

                ' A NULL date leaves the property at its Date default (year 1); the SQL builders
                ' below treat year 1 as "no date" and write IS NULL, so the round trip is kept.
                If Not IsDBNull(.Item("UseByDate")) Then
                    typWMS_PackageLine.UseByDate = .Item("UseByDate")
                End If

                If Not IsDBNull(.Item("MfgDate")) Then
                    typWMS_PackageLine.MfgDate = .Item("MfgDate")
                End If

                typWMS_PackageLine.SerialBatch = .Item("SerialBatch").ToString()
                typWMS_PackageLine.Quantity = .Item("Quantity")
                typWMS_PackageLine.GradeID = .Item("GradeID")
                typWMS_PackageLine.OrigQuantity = .Item("OrigQuantity")
                typWMS_PackageLine.ChildPackageID = .Item("ChildPackageID")


                ' The lookup columns are optional, so views from queries without these joins can
                ' still be mapped; a missing column leaves the field unset.
                If dtvView.Table.Columns.Contains("ProductCode") Then
                    typWMS_PackageLine._ProductCode = .Item("ProductCode").ToString
                End If
                If dtvView.Table.Columns.Contains("ProductDesc") Then
                    typWMS_PackageLine._ProductDesc = .Item("ProductDesc").ToString
                End If
                If dtvView.Table.Columns.Contains("GradeCode") Then
                    typWMS_PackageLine._GradeCode = .Item("GradeCode").ToString
                End If
                If dtvView.Table.Columns.Contains("GradeDesc") Then
                    typWMS_PackageLine._GradeDesc = .Item("GradeDesc").ToString
                End If

                If dtvView.Table.Columns.Contains("UOMCode") Then
                    typWMS_PackageLine._UOMCode = .Item("UOMCode").ToString
                End If
            End With

        Catch ex As Exception
            ' Errors part way through are reported, and the partly filled object is still returned
            ' below.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_PackageLine

    End Function

    ''' <summary>
    ''' Runs the incrementing UPDATE from GetSQL_Update_WMS_PackageLine on its own; no row is
    ''' inserted if none matches the key.
    ''' </summary>
    Public Shared Function UpdateWMS_PackageLine(ByVal typWMS_PackageLine As cls_WMS_PackageLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim StrSQL As String = ""

            StrSQL = GetSQL_Update_WMS_PackageLine(typWMS_PackageLine, typConnection)

            bReturn = typConnection.dbcConnector.ExecSQL(StrSQL)
            If Not bReturn Then
                ' ExecSQL gives only a Boolean, so the failure detail is fetched from the
                ' connector's stored exception.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn

    End Function

    ''' <summary>
    ''' Runs a plain INSERT for the line, without the existence check that
    ''' GetSQL_Save_WMS_PackageLine adds.
    ''' </summary>
    Public Shared Function InsertWMS_PackageLine(ByVal typWMS_PackageLine As cls_WMS_PackageLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim StrSQL As String = ""

            StrSQL = GetSQL_Insert_WMS_PackageLine(typWMS_PackageLine, typConnection)

            bReturn = typConnection.dbcConnector.ExecSQL(StrSQL)
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Replaces all stored lines of typPackage with its in-memory PackageLines and posts stock side
    ''' effects per line. Returns False on the first failed step. With no lines it returns the
    ''' result of the delete.
    ''' </summary>
    Public Shared Function SavePackageLines(ByVal typPackage As cls_WMS_Package, ByVal dteAdjustmentDate As Date, ByVal typConnection As clsConnectionVars) As Boolean
        Try

            Dim strSQL As String = ""
            Dim bReturn As Boolean

            ' All existing lines are deleted first. So the upsert below only finds an existing row
            ' when an earlier line in this same list has an identical key, and then the quantities
            ' are summed into one row.
            strSQL = GetSQL_Delete_WMS_PackageLine(typPackage.ID, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

            If Not bReturn Then
                Return False
            End If


            For iPalletLine As Integer = 0 To typPackage.PackageLines.Count - 1

                ' Lines added to a new package may not carry its ID yet, so it is stamped here
                ' before the SQL is built.
                typPackage.PackageLines.Item(iPalletLine).PackageID = typPackage.ID
                strSQL = GetSQL_Save_WMS_PackageLine(typPackage.PackageLines.Item(iPalletLine), typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                ' Exit For keeps bReturn False, so the function returns False without running the
                ' stock steps for this or any later line.
                If Not bReturn Then Exit For

                With typPackage.PackageLines.Item(iPalletLine)

                    '20130904 - Adjustments for the package. This is before the package is despatched. Once it is despatched, the adjustments should be done directly.
                    '20130831 - Adjustments for the package. This is before the package is despatched. Once it is despatched, the adjustments should be done directly.
                    If typPackage.IsDespatched = DBConnector.YesNoType.No Then
                        '20131002 - Added check for new/unknown package.
                        If ._BinLocationID <> typPackage.BinLocationID OrElse Convert.ToDouble(._OrigPalletLineQuantity) <> .Quantity Then
                            ' The bin or quantity differs from what was loaded, so stock is moved
                            ' from the line's bin to the package's bin. Example: original quantity
                            ' "10", current Quantity 12, same bin gives a transfer of 12. Passing
                            ' False means the incoming transaction is always tagged with this
                            ' package's ID.
                            bReturn = TransferStock(typPackage.PackageLines.Item(iPalletLine), typPackage, typConnection, dteAdjustmentDate, False)
                            If Not bReturn Then
                                Return False
                            End If
                        End If
                    End If

                    '20130930 - When move the package between different warehouse or bin location, if the package has packagelines, then the product in the packagelines is also moved to a new location. So set the prevPackageID of these moved product to 0 
                    If ._PrevPackageID <> 0 AndAlso ._PrevPackageID <> typPackage.ID Then
                        ' The line came from another package, so its quantity is taken out of the
                        ' matching line there. Example: Quantity 5 moved from package 7 lowers
                        ' that package's matching line by 5. The WHERE key repeats the one in
                        ' GetSQL_Save_WMS_PackageLine, and year 1 dates are matched as IS NULL.
                        strSQL = "UPDATE WMS_PackageLine SET Quantity = Quantity - " & .Quantity
                        strSQL &= " FROM WMS_PackageLine "
                        strSQL &= " WHERE PackageID = " & ._PrevPackageID
                        strSQL &= " AND ProductID = " & .ProductID
                        strSQL &= " AND SerialBatch = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                        strSQL &= " AND GradeID = " & .GradeID
                        If .UseByDate.Year > 1 Then
                            strSQL &= " AND UseBydate = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                        Else
                            strSQL &= " AND UseBydate IS NULL "
                        End If
                        If .MfgDate.Year > 1 Then
                            strSQL &= " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                        Else
                            strSQL &= " AND MfgDate IS NULL "
                        End If
                        strSQL &= " AND ChildPackageID = " & .ChildPackageID
                        bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                        If Not bReturn Then Exit For
                    End If

                    '20130930 - Set the child package as a childpackage.
                    If .ChildPackageID > 0 Then
                        ' Any package referenced as a child of a line is flagged as a child
                        ' package so it can be told apart from top-level packages.
                        strSQL = "UPDATE WMS_Package SET IsChildPackage = " & DBConnector.YesNoType.Yes & " WHERE ID = " & .ChildPackageID
                        bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                        If Not bReturn Then Exit For
                    End If
                End With
            Next

            Return bReturn

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Posts a stock move for one package line as two PALLETADJUST transactions: a negative one out
    ''' of the line's current bin and a positive one into the package's bin. Both use the line's
    ''' full Quantity. It then inserts them and updates stock levels, returning False if either step
    ''' fails.
    ''' </summary>
    Friend Shared Function TransferStock(ByVal typPackageLine As cls_WMS_PackageLine, ByVal typPackage As cls_WMS_Package, ByVal typConnection As clsConnectionVars, ByVal dteAdjustmentDate As Date, ByVal bRemoveStockFromPackage As Boolean) As Boolean
        Try
            '20090718   Creating a transaction list cause this could be changed to handle moving stock between warehouses.
            Dim lstTransactions As New List(Of cls_WMS_StockTransaction)
            '20130730 - Set the UOM for the record.
            Dim lUOMID As Long = clsProduct.GetProductSOH_UOMID(typPackageLine.ProductID, typConnection)
            ' Starts from the product's stock-on-hand UOM and uses the ID of the record
            ' GetProdAltUOM returns for this principal and product.
            lUOMID = clsProdAltUOM.GetProdAltUOM(typConnection, typPackage.PrincipalID, typPackageLine.ProductID, lUOMID).ID

            '20130904 - Removing quantity from the bin location.
            lstTransactions.Add(New cls_WMS_StockTransaction) '0
            With lstTransactions(0)
                .PrincipalID = typPackage.PrincipalID
                .ProductID = typPackageLine.ProductID
                .WarehouseID = typPackage.WarehouseID
                .BinLocationID = typPackageLine._BinLocationID
                .Serial_Batch = typPackageLine.SerialBatch
                .GradeID = typPackageLine.GradeID
                .Qty = typPackageLine.Quantity * -1
                .TransactionType = StockTransType.PALLETADJUST
                .ReferenceID = typPackage.ID
                .UserID = typConnection.chlHandler.UserID
                '20130730 - Include UOMID when inserting the transaction.
                .UOMID = lUOMID
                .TransactionQty = typPackageLine.Quantity * -1
                .DocumentDate = dteAdjustmentDate
                .UseByDate = typPackageLine.UseByDate
                .MfgDate = typPackageLine.MfgDate

                ' The outgoing side is tagged with this package when stock is being removed from
                ' it. Otherwise it is tagged with the previous package when the line came from a
                ' different one. With neither, PackageID keeps its default.
                If bRemoveStockFromPackage Then
                    .PackageID = typPackage.ID
                ElseIf typPackageLine._PrevPackageID <> 0 AndAlso typPackageLine._PrevPackageID <> typPackage.ID Then
                    .PackageID = typPackageLine._PrevPackageID
                End If
            End With

            '20130917 - Adding the qty to the package bin location.
            '20130904 - Adding quantity to the package bin location.
            lstTransactions.Add(lstTransactions(0).Clone(typConnection)) '1
            With lstTransactions(1)
                'Turn the qty to a +ve.
                .Qty *= -1
                .TransactionQty *= -1
                .BinLocationID = typPackage.BinLocationID
                ' Or does not short-circuit, which is harmless here since both sides are plain
                ' comparisons. When not removing, as from SavePackageLines, the stock always lands
                ' on this package. When removing from the line's own package, it lands loose with
                ' PackageID 0.
                If Not bRemoveStockFromPackage Or (typPackageLine._PrevPackageID <> 0 AndAlso Not typPackageLine._PrevPackageID = typPackage.ID) Then
                    .PackageID = typPackage.ID
                Else
                    .PackageID = 0
                End If
            End With

            ' Sorting by Qty descending puts the positive transaction first. Example: Quantity 8
            ' gives the order +8 then -8, and both later calls receive them in that order.
            lstTransactions = lstTransactions.OrderByDescending(Function(x) x.Qty).ToList
            '20130904 - Saving the transactions to the database and updating the WHBB table.
            If clsStockTransaction.InsertStockTransactions(lstTransactions, typConnection) Then
                '20130718 - Updating the stock levels with this transaction.
                Return clsProductWarehouseBatchBin.UpdateStockLevels(lstTransactions, typConnection, False, False)
            Else
                Return False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Takes each removed line off the original package while leaving it in the same bin. This is a
    ''' negative transaction tagged with the package and a positive one with the package tag
    ''' cleared. All transactions go in one insert and one stock update. Null or empty input returns
    ''' True with no database work.
    ''' </summary>
    Public Shared Function CreateTransactionsForRemovedStock(ByVal typOrigPackage As cls_WMS_Package, ByVal lstRemovedLines As List(Of cls_WMS_PackageLine), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim lstTransactions As New List(Of cls_WMS_StockTransaction)

            If lstRemovedLines Is Nothing OrElse lstRemovedLines.Count = 0 Then Return True

            For Each typLine As cls_WMS_PackageLine In lstRemovedLines

                '20130730 - Set the UOM for the record.
                Dim lUOMID As Long = clsProduct.GetProductSOH_UOMID(typLine.ProductID, typConnection)
                ' Same UOM choice as TransferStock: the stock-on-hand UOM, then the ID of the
                ' alternate UOM record for the principal.
                lUOMID = clsProdAltUOM.GetProdAltUOM(typConnection, typOrigPackage.PrincipalID, typLine.ProductID, lUOMID).ID

                '20130904 - Removing quantity from the bin location.
                Dim typTransaction As New cls_WMS_StockTransaction
                With typTransaction
                    .PrincipalID = typOrigPackage.PrincipalID
                    .ProductID = typLine.ProductID
                    .WarehouseID = typOrigPackage.WarehouseID
                    .BinLocationID = typLine._BinLocationID
                    .Serial_Batch = typLine.SerialBatch
                    .GradeID = typLine.GradeID
                    .Qty = typLine.Quantity * -1
                    .TransactionType = StockTransType.PALLETADJUST
                    .ReferenceID = typOrigPackage.ID
                    .UserID = typConnection.chlHandler.UserID
                    '20130730 - Include UOMID when inserting the transaction.
                    .UOMID = lUOMID
                    .TransactionQty = typLine.Quantity * -1
                    ' Unlike TransferStock, there is no adjustment date parameter, so the
                    ' transactions are dated with the current day.
                    .DocumentDate = Today
                    .UseByDate = typLine.UseByDate
                    .MfgDate = typLine.MfgDate

                    .PackageID = typOrigPackage.ID
                End With
                lstTransactions.Add(typTransaction)

                ' The clone keeps the same bin, so the pair nets to zero in the bin and only moves
                ' the quantity off the package.
                typTransaction = typTransaction.Clone(typConnection)
                With typTransaction
                    'Turn the qty to a +ve.
                    .Qty *= -1
                    .TransactionQty *= -1
                    ' Nothing sets PackageID to its type's default, so the positive side carries
                    ' no package.
                    .PackageID = Nothing
                End With
                lstTransactions.Add(typTransaction)
            Next
            '20130904 - Saving the transactions to the database and updating the WHBB table.
            If clsStockTransaction.InsertStockTransactions(lstTransactions, typConnection) Then
                '20130718 - Updating the stock levels with this transaction.
                Return clsProductWarehouseBatchBin.UpdateStockLevels(lstTransactions, typConnection, False, False)
            Else
                Return False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Builds one T-SQL batch that adds to an existing line with the same key or else inserts a new
    ''' one. The key is package, product, serial/batch, grade, use-by date, mfg date and child
    ''' package. It must stay in step with the WHERE clause of GetSQL_Update_WMS_PackageLine.
    ''' </summary>
    Public Shared Function GetSQL_Save_WMS_PackageLine(ByVal typWMS_PackageLine As cls_WMS_PackageLine, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try

            strSQL = "IF EXISTS(SELECT ID FROM WMS_PackageLine WHERE PackageID = " & typWMS_PackageLine.PackageID & vbCrLf
            strSQL &= " AND ProductID = " & typWMS_PackageLine.ProductID
            strSQL &= " AND SerialBatch = " & typConnection.dbcConnector.Str2SQL(typWMS_PackageLine.SerialBatch)
            strSQL &= " AND GradeID= " & typWMS_PackageLine.GradeID
            ' Year 1 is the unset Date default, so it is matched with IS NULL, because = against
            ' NULL never matches in SQL.
            If typWMS_PackageLine.UseByDate.Year > 1 Then
                strSQL &= " AND UseBydate = " & typConnection.dbcConnector.Date2SQL(typWMS_PackageLine.UseByDate)
            Else
                strSQL &= " AND UseBydate IS NULL "
            End If
            If typWMS_PackageLine.MfgDate.Year > 1 Then
                strSQL &= " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(typWMS_PackageLine.MfgDate)
            Else
                strSQL &= " AND MfgDate IS NULL "
            End If
            strSQL &= " AND ChildPackageID = " & typWMS_PackageLine.ChildPackageID
            strSQL &= ") " & vbCrLf
            strSQL &= " BEGIN " & vbCrLf
            strSQL &= GetSQL_Update_WMS_PackageLine(typWMS_PackageLine, typConnection)
            strSQL &= " END " & vbCrLf
            strSQL &= " ELSE " & vbCrLf
            strSQL &= " BEGIN " & vbCrLf
            strSQL &= GetSQL_Insert_WMS_PackageLine(typWMS_PackageLine, typConnection)
            strSQL &= " END " & vbCrLf

        Catch ex As Exception
            ' On error, the returned text is a call to LogCriticalError with the method name. A
            ' caller that executes it logs the error and does not write a line.
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function


    ''' <summary>
    ''' Inserts the line's key fields and Quantity; ID and OrigQuantity are not supplied here. Both
    ''' dates always go through Date2SQL, even when unset.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_PackageLine(ByVal typWMS_PackageLine As cls_WMS_PackageLine, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            With typWMS_PackageLine
                strSQL = " INSERT INTO [WMS_PackageLine] "
                strSQL &= " ( "
                strSQL &= "  [PackageID] "
                strSQL &= ", [ProductID] "
                strSQL &= ", [UseByDate] "
                strSQL &= ", [MfgDate] "
                strSQL &= ", [SerialBatch] "
                strSQL &= ", [Quantity] "
                strSQL &= ", [GradeID] "
                strSQL &= ", [ChildPackageID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .PackageID
                strSQL &= ", " & .ProductID
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                strSQL &= ", " & .Quantity
                strSQL &= ", " & .GradeID
                strSQL &= ", " & .ChildPackageID
                strSQL &= " ) "
            End With
        Catch ex As Exception
            ' Same fallback as the other builders: the method name is passed to LogCriticalError
            ' in place of the INSERT.
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Adds the line's Quantity to the stored Quantity rather than replacing it. Example: a stored
    ''' 4 plus a line of 6 gives 10. A negative Quantity lowers the stored value.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_PackageLine(ByVal typWMS_PackageLine As cls_WMS_PackageLine, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            With typWMS_PackageLine

                strSQL = " UPDATE [WMS_PackageLine] "
                strSQL &= " SET "

                strSQL &= "   [Quantity] = [Quantity] + " & .Quantity

                strSQL &= " WHERE "
                strSQL &= "  [PackageID] = " & .PackageID & vbCrLf
                strSQL &= "AND [ProductID] = " & .ProductID & vbCrLf
                strSQL &= "AND [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch) & vbCrLf
                strSQL &= "AND [GradeID] = " & .GradeID & vbCrLf
                ' The date tests match the upsert's key, so a line with no dates only updates rows
                ' whose dates are NULL.
                If typWMS_PackageLine.UseByDate.Year > 1 Then
                    strSQL &= " AND UseBydate = " & typConnection.dbcConnector.Date2SQL(typWMS_PackageLine.UseByDate)
                Else
                    strSQL &= " AND UseBydate IS NULL "
                End If
                If typWMS_PackageLine.MfgDate.Year > 1 Then
                    strSQL &= " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(typWMS_PackageLine.MfgDate)
                Else
                    strSQL &= " AND MfgDate IS NULL "
                End If
                strSQL &= " AND ChildPackageID = " & typWMS_PackageLine.ChildPackageID

            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Matches on PackageID alone, so it removes every line of the package. SavePackageLines
    ''' depends on this before re-adding the lines.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_PackageLine(ByVal lPackageID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            strSQL = " DELETE FROM [WMS_PackageLine] "
            strSQL &= " WHERE "
            strSQL &= " [PackageID] = " & lPackageID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Selects the line columns plus product, grade and UOM codes and descriptions for the current
    ''' language. The LEFT JOINs keep lines whose lookups are missing. sCondition is appended
    ''' verbatim after the joins, so it must be empty or begin with WHERE (or later clauses).
    ''' </summary>
    Public Shared Function GetSQL_WMS_PackageLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= "  [WMS_PackageLine].[ID] "
            strSQL &= ", [WMS_PackageLine].[PackageID] "
            strSQL &= ", [WMS_PackageLine].[ProductID] "
            strSQL &= ", [WMS_PackageLine].[UseByDate] "
            strSQL &= ", [WMS_PackageLine].[MfgDate] "
            strSQL &= ", [WMS_PackageLine].[SerialBatch] "
            strSQL &= ", [WMS_PackageLine].[Quantity] "
            strSQL &= ", [WMS_PackageLine].[GradeID] "
            strSQL &= ", [WMS_PackageLine].[OrigQuantity] "
            strSQL &= ", [WMS_PackageLine].[ChildPackageID] "
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "ProductDesc")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Grade", "P_Grade_ML", "GradeCode")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Grade", "P_Grade_ML", "GradeDesc")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_UOM", "P_UOM_ML", "UOMCode")

            strSQL &= " FROM [WMS_PackageLine] "
            strSQL &= " LEFT JOIN Product ON Product.ID = WMS_PackageLine.ProductID "
            ' The current language is part of each join condition rather than the WHERE clause, so
            ' a missing translation leaves the ML columns NULL but keeps the row.
            strSQL &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID & ")"
            strSQL &= " LEFT JOIN Param AS P_Grade ON P_Grade.ID = WMS_PackageLine.GradeID "
            strSQL &= " LEFT JOIN Param_ML AS P_Grade_ML ON (P_Grade_ML.ParamID = P_Grade.ID AND P_Grade_ML.LanguageID = " & sysInfo.CurrentLanguageID & ") "
            ' The UOM shown is the product's stock-on-hand UOM, joined through Product, not a
            ' value stored on the line.
            strSQL &= " LEFT JOIN Param as P_UOM on P_UOM.[ID] = [Product].[SOH_UOMID]"
            strSQL &= " LEFT JOIN Param_ML AS P_UOM_ML ON (P_UOM_ML.ParamID = P_UOM.ID AND P_UOM_ML.LanguageID = " & sysInfo.CurrentLanguageID & ") "
            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Returns all lines of one package, in the order the query yields them. An empty result, or an
    ''' error (which is reported), gives an empty list.
    ''' </summary>
    Public Shared Function GetPackageLines(ByVal lPackageID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_PackageLine)
        Dim lstPackageLines As New List(Of cls_WMS_PackageLine)
        Try
            Dim strSQL As String = GetSQL_WMS_PackageLine(typConnection, "WHERE PackageID = " & lPackageID)
            Dim dsCustomers As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim dtvCustomers As DataView

            ' Rows are mapped only on the False (not empty) case; any other value skips the loop.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCustomers)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    dtvCustomers = New DataView(dsCustomers.Tables(0))
                    For iRow As Integer = 0 To dtvCustomers.Count - 1
                        ' The same view is passed each time with a different index, so each row
                        ' becomes its own object.
                        lstPackageLines.Add(Populate_WMS_PackageLine(dtvCustomers, typConnection, iRow))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPackageLines
    End Function

    ''' <summary>
    ''' Runs the line query with a caller-supplied condition, which must follow the rules noted on
    ''' GetSQL_WMS_PackageLine. Every non-error result is mapped, and an empty table just yields
    ''' zero iterations.
    ''' </summary>
    Public Shared Function GetPackageLines(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_PackageLine)
        Dim lstPackageLines As New List(Of cls_WMS_PackageLine)
        Try
            Dim strSQL As String = GetSQL_WMS_PackageLine(typConnection, sCondition)

            Dim dsCustomers As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCustomers)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    For iRow As Integer = 0 To dsCustomers.Tables(0).Rows.Count - 1
                        ' A new unsorted view over the table is built for each row; without sort
                        ' or filter, the view index matches iRow in the table.
                        lstPackageLines.Add(Populate_WMS_PackageLine(New DataView(dsCustomers.Tables(0)), typConnection, iRow))
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPackageLines
    End Function

    ''' <summary>
    ''' Loads a single line by its ID.
    ''' </summary>
    Public Shared Function GetWMS_PackageLine(ByVal lPackageLineID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_PackageLine
        Dim typPackage As New cls_WMS_PackageLine
        Try
            Dim strSQL As String = ""
            Dim dsPackage As DataSet
            ' The view starts with no table, so if the query reports an error,
            ' Populate_WMS_PackageLine hits its null-table branch and a blank line is returned.
            Dim dtvPackage As New DataView

            strSQL = GetSQL_WMS_PackageLine(typConnection, "WHERE [WMS_PackageLine].[ID] = " & lPackageLineID)
            dsPackage = typConnection.dbcConnector.GetDataSet(strSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dsPackage) <> DBConnector.TrueFalseErrorType.Error Then
                dtvPackage = New DataView(dsPackage.Tables(0))
            End If

            ' Row 0 is read, because the ID condition selects at most one row.
            typPackage = Populate_WMS_PackageLine(dtvPackage, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPackage
    End Function

End Class
