''' <summary>
''' Loads, writes and reserves pick-job batch/bin allocation rows held in MFG_PickJobBatchBin, and
''' keeps WMS_ProdWHBatchBin.ReservedQty in step with them. Most members only build SQL text for the
''' caller to run; SavePickJobBatchBins and GetMFG_PickJobBatchBin are the ones that run it.
''' GetSQL_UpdateReservations turns each line's Quantity into a stock-unit amount, stores it in
''' SOHQuantity and adds it to ReservedQty. GetSQL_RollbackReservations later subtracts those same
''' summed SOHQuantity values, so SOHQuantity has to be saved before a rollback can undo a
''' reservation. GetMFG_PickJobBatchBin reads the rows back and rewrites AvailQty per batch bin in
''' each line's product unit. When a builder fails, it reports through Err_Handler and returns an
''' EXEC LogCriticalError call instead of a partial statement.
''' </summary>
Public Class clsPickJobBatchBin

    ''' <summary>
    ''' Copies row iRow of the view into a new object. If the view or its table is Nothing, the
    ''' connector's last error is reported and an empty object comes back. If iRow is past the end,
    ''' an empty object comes back with no error. A failure partway through, such as a DBNull in a
    ''' column assigned directly, is reported, and the object is returned with only the fields set
    ''' before that column.
    ''' </summary>
    Public Shared Function Populate_MFG_PickJobBatchBin(ByVal dtvView As DataView , ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_MFG_PickJobBatchBin
        Dim typMFG_PickJobBatchBin As New cls_MFG_PickJobBatchBin
        Try
            Dim dtRow As DataRowView
            If (dtvView Is Nothing) OrElse (dtvView.Table Is Nothing) Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf dtvView.Count > iRow Then
                'load class with values
                dtRow = dtvView(iRow)
                typMFG_PickJobBatchBin.ID = dtRow("ID")
                typMFG_PickJobBatchBin.PickJobID = dtRow("PickJobID")
                typMFG_PickJobBatchBin.PickJobLineID = dtRow("PickJobLineID")
                typMFG_PickJobBatchBin.ProductID = dtRow("ProductID")
                ' ToString turns a DBNull batch into an empty string, so this field never fails on
                ' NULL.
                typMFG_PickJobBatchBin.SerialBatch = dtRow("SerialBatch").ToString
                typMFG_PickJobBatchBin.GradeID = dtRow("GradeID")
                ' Only the two dates are guarded against DBNull. When NULL they keep the class
                ' default, and the INSERT and UPDATE builders then write that default back through
                ' Date2SQL.
                If Not (IsDBNull(dtRow("UseByDate"))) Then typMFG_PickJobBatchBin.UseByDate = dtRow("UseByDate")
                If Not (IsDBNull(dtRow("MfgDate"))) Then typMFG_PickJobBatchBin.MfgDate = dtRow("MfgDate")
                typMFG_PickJobBatchBin.BinLocationID = dtRow("BinLocationID")
                typMFG_PickJobBatchBin.Quantity = dtRow("Quantity")
                typMFG_PickJobBatchBin.SOHQuantity = dtRow("SOHQuantity")
                typMFG_PickJobBatchBin.ProdWHBatchBinID = dtRow("ProdWHBatchBinID")
                dtRow = Nothing
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_PickJobBatchBin
    End Function

    ''' <summary>
    ''' ID is left out because the database assigns it, and SavePickJobBatchBins reads it back
    ''' through Identity. The column list and the VALUES list must stay in the same order.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_PickJobBatchBin(ByVal typMFG_PickJobBatchBin As DBStructure.cls_MFG_PickJobBatchBin, _
                                                ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typMFG_PickJobBatchBin
                strSQL = " INSERT INTO [MFG_PickJobBatchBin] "
                strSQL &= " ( "
                strSQL &= "  [PickJobID] "
                strSQL &= ", [PickJobLineID] "
                strSQL &= ", [ProductID] "
                strSQL &= ", [SerialBatch] "
                strSQL &= ", [GradeID] "
                strSQL &= ", [UseByDate] "
                strSQL &= ", [MfgDate] "
                strSQL &= ", [BinLocationID] "
                strSQL &= ", [Quantity] "
                strSQL &= ", [SOHQuantity] "
                strSQL &= ", [ProdWHBatchBinID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' Numeric fields are appended as plain literals, while text and dates go through
                ' the connector's Str2SQL and Date2SQL formatting.
                strSQL &= "  " & .PickJobID
                strSQL &= ", " & .PickJobLineID
                strSQL &= ", " & .ProductID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                strSQL &= ", " & .GradeID
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                strSQL &= ", " & .BinLocationID
                strSQL &= ", " & .Quantity
                strSQL &= ", " & .SOHQuantity
                strSQL &= ", " & .ProdWHBatchBinID
                strSQL &= " ) "
            End With
        Catch ex As Exception
            ' A caller that runs the returned text unchecked will therefore only call the logging
            ' procedure, with the method name as its argument.
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Rewrites every column except ID for the row whose ID matches the object. The object's ID
    ''' must therefore come from Populate or from SavePickJobBatchBins.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_PickJobBatchBin(ByVal typMFG_PickJobBatchBin As DBStructure.cls_MFG_PickJobBatchBin, _
                                                ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typMFG_PickJobBatchBin
                strSQL = " UPDATE [MFG_PickJobBatchBin] "
                strSQL &= " SET "
                strSQL &= "  [PickJobID] = " & .PickJobID
                strSQL &= ", [PickJobLineID] = " & .PickJobLineID
                strSQL &= ", [ProductID] = " & .ProductID
                strSQL &= ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                strSQL &= ", [GradeID] = " & .GradeID
                strSQL &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                strSQL &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                strSQL &= ", [BinLocationID] = " & .BinLocationID
                strSQL &= ", [Quantity] = " & .Quantity
                strSQL &= ", [SOHQuantity] = " & .SOHQuantity
                strSQL &= ", [ProdWHBatchBinID] = " & .ProdWHBatchBinID
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Selects every allocation row of one pick job, ordered by ID, along with lookup codes and
    ''' descriptions in the current language. lStatusID decides whether a row's SOHQuantity counts
    ''' as already held in ReservedQty. GetMFG_PickJobBatchBin relies on the PrevReservedQty,
    ''' AvailQty, ProductUOMID and ProdWHBatchBinID columns.
    ''' </summary>
    Public Shared Function GetSQL_MFG_PickJobBatchBin(lPickJobID As Long, lStatusID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim strSQL As String = ""
        Try

            strSQL = " SELECT "
            strSQL &= "  [MFG_PickJobBatchBin].[ID] "
            strSQL &= ", [MFG_PickJobBatchBin].[PickJobID] "
            strSQL &= ", [MFG_PickJobBatchBin].[PickJobLineID] "
            strSQL &= ", [MFG_PickJobBatchBin].[ProductID] "
            strSQL &= ", [MFG_PickJobBatchBin].[SerialBatch] "
            strSQL &= ", [MFG_PickJobBatchBin].[GradeID] "
            strSQL &= ", [MFG_PickJobBatchBin].[UseByDate] "
            strSQL &= ", [MFG_PickJobBatchBin].[MfgDate] "
            strSQL &= ", [MFG_PickJobBatchBin].[BinLocationID] "
            strSQL &= ", [MFG_PickJobBatchBin].[Quantity] "
            strSQL &= ", [MFG_PickJobBatchBin].[SOHQuantity] "
            strSQL &= ", [MFG_PickJobBatchBin].[ProdWHBatchBinID] "

            ' Only at the PickGenerated status is the row's own reservation exposed as
            ' PrevReservedQty. For any other status it is zero, so it adds nothing when available
            ' stock is rebuilt.
            If lStatusID = clsPickJobStatusVar.GetValue(eBatchPickJobStatus.PickGenerated, typConnection) Then
                strSQL &= ", [MFG_PickJobBatchBin].[SOHQuantity] AS PrevReservedQty "
            Else
                strSQL &= ", CAST(0 AS Decimal(18,6)) AS PrevReservedQty "
            End If
            ' This is a second copy of the current batch bin, so the caller can tell later whether
            ' the row was moved to another batch bin.
            strSQL &= ", [MFG_PickJobBatchBin].[ProdWHBatchBinID] AS [OrigProdWHBatchBinID] "
            strSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
            strSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationDesc")
            strSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_Grade", "P_Grade_ML", "GradeCode")
            strSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "P_Grade", "P_Grade_ML", "GradeDesc")
            ' BinLocationID is selected again, this time taken from the batch bin's bin location
            ' through the joins rather than from the stored column.
            strSQL &= ", [WMS_BinLocation].[ID] AS [BinLocationID] "
            ' This is the free stock of the batch bin in stock units. GetMFG_PickJobBatchBin
            ' overwrites it with a product-unit figure.
            strSQL &= ", [WMS_ProdWHBatchBin].[SOHQty] - [WMS_ProdWHBatchBin].[ReservedQty] AS [AvailQty] "
            strSQL &= ", [WMS_ProdWHBatchBin].[LastReceiptDate] "
            strSQL &= ", [MFG_PickJobLine].[ProductUOMID] "
                ' Every join is a LEFT JOIN, so allocation rows still appear when the line, grade,
                ' batch bin or bin location is missing. The joined columns are then NULL.
                strSQL &= " FROM [MFG_PickJobBatchBin] "
                strSQL &= " LEFT JOIN MFG_PickJobLine ON MFG_PickJobLine.ID = MFG_PickJobBatchBin.PickJobLineID "
                strSQL &=                              " LEFT JOIN [Param] AS [P_Grade] ON [P_Grade].[ID] = [MFG_PickJobBatchBin].[GradeID] "
                strSQL &=                              " LEFT JOIN [Param_ML] AS [P_Grade_ML] ON [P_Grade_ML].[ParamID] = [P_Grade].[ID] "
                strSQL &=                              " AND [P_Grade_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
                strSQL &=                              " LEFT JOIN [WMS_ProdWHBatchBin] ON [WMS_ProdWHBatchBin].[ID] = [MFG_PickJobBatchBin].[ProdWHBatchBinID] "
                strSQL &=                              " LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [WMS_ProdWHBatchBin].[BinLocationID] "
                strSQL &=                              " LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = "
                strSQL &=                              " [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ""
                strSQL &= "WHERE MFG_PickJobBatchBin.PickJobID = " & lPickJobID
            strSQL &= "ORDER BY MFG_PickJobBatchBin.ID "


        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Rollback AND delete the necessary QTYS - Like a CancelReservations as NOTHING is picked
    ''' </summary>
    Public Shared Function GetSQL_RollbackReservations(ByVal lPickJobID As Long, ByVal bDoNotDelete As Boolean, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            ' This UPDATE must run before the optional DELETE, because its subquery reads the very
            ' rows that the DELETE removes.
            strSQL &= "           UPDATE " & vbCrLf
            strSQL &= "              [WMS_ProdWHBatchBin] " & vbCrLf
            strSQL &= "           SET " & vbCrLf
            strSQL &= "              [ReservedQty] = [ReservedQty] - [MFG_PickJobBatchBin].[SOHQuantity] " & vbCrLf
            strSQL &= "           FROM " & vbCrLf
            strSQL &= "            ( " & vbCrLf
            strSQL &= "               [WMS_ProdWHBatchBin] " & vbCrLf
            strSQL &= "             	INNER JOIN " & vbCrLf
            ' The job's SOHQuantity is summed per batch bin first, so each WMS_ProdWHBatchBin row
            ' is updated once by the total. For example, two rows of 5 and 3 on batch bin 42 lower
            ' its ReservedQty by 8. Rows with no batch bin (zero or less) are skipped.
            strSQL &= "                  ( SELECT " & vbCrLf
            strSQL &= "                      SUM([MFG_PickJobBatchBin].[SOHQuantity]) as SOHQuantity, " & vbCrLf
            strSQL &= "                      [MFG_PickJobBatchBin].[ProdWHBatchBinID] " & vbCrLf
            strSQL &= "                    FROM " & vbCrLf
            strSQL &= "                       [MFG_PickJobBatchBin] " & vbCrLf
            strSQL &= "             	     WHERE  [MFG_PickJobBatchBin].[PickJobID] = " & lPickJobID & " AND ProdWHBatchBinID > 0 " & vbCrLf
            strSQL &= "             	     GROUP BY [ProdWHBatchBinID] " & vbCrLf
            strSQL &= "             	   ) AS MFG_PickJobBatchBin " & vbCrLf
            strSQL &= "              	   ON " & vbCrLf
            strSQL &= "              	   ( " & vbCrLf
            strSQL &= "                      [WMS_ProdWHBatchBin].[ID] = [MFG_PickJobBatchBin].[ProdWHBatchBinID] " & vbCrLf
            strSQL &= "                  ) " & vbCrLf
            strSQL &= "            ) " & vbCrLf

            ' When bDoNotDelete is True, only the reservations are released and the allocation
            ' rows stay in place.
            If Not bDoNotDelete Then
                strSQL &= " DELETE FROM [MFG_PickJobBatchBin] WHERE [PickJobID] = " & lPickJobID & vbCrLf
            End If

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Runs the pick-job select. If the query fails, the error is reported and the dataset is
    ''' returned as it is. If there are no rows, defaults are applied and the empty dataset is
    ''' returned. Otherwise AvailQty is rebuilt before returning. An exception is reported and the
    ''' function returns Nothing.
    ''' </summary>
    Public Shared Function GetMFG_PickJobBatchBin(lPickJobID As Long, lStatusID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As DataSet
        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_MFG_PickJobBatchBin(lPickJobID, lStatusID, typConnection)

            Dim ds As DataSet
            ds =typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return ds
                Case DBConnector.TrueFalseErrorType.True
                    gcmlFunction.SetDefault(ds, "")
                    Return ds
            End Select

            ' Two views share one table. dvPrevBL is sorted by batch bin, so rows of the same
            ' batch bin come one after another. dvBinLocs is then filtered to one batch bin and
            ' sorted by UOM.
            Dim dvBinLocs As DataView = New DataView(ds.Tables(0)) With {.Sort = "ProductUOMID"}
            Dim dvPrevBL As DataView = New DataView(ds.Tables(0)) With {.Sort = "ProdWHBatchBinID"}

            ' lastBinLoc starts at 0, so rows with ProdWHBatchBinID 0 are never recalculated. Each
            ' batch bin is handled only at its first row; this matters because later rows of that
            ' batch bin already hold the converted AvailQty, and that value must not be used as a
            ' base again.
            Dim lastBinLoc As Long = 0
            Dim currLoc As Long
            For i As Integer = 0 To dvPrevBL.Count - 1
                Dim drv As DataRowView = dvPrevBL(i)
                currLoc = drv("ProdWHBatchBinID")
                If currLoc <> lastBinLoc Then
                    'New BatchBin
                    lastBinLoc = currLoc
                    'Get Total PrevqtyReserved for BinLocation
                    dvBinLocs.RowFilter = "ProdWHBatchBinID = " & currLoc
                    ' The batch bin's free stock plus this job's own earlier reservations on it
                    ' gives what this job may pick. For example, AvailQty 70 with rows reserving
                    ' 10 and 5 at PickGenerated gives 85. At any other status it stays 70.
                    Dim prevTotalReserved As Decimal = gcmlFunction.GetValue(drv("AvailQty").ToString, 6)
                    For j As Integer = 0 To dvBinLocs.Count - 1
                        prevTotalReserved += dvBinLocs(j)("PrevReservedQty")
                    Next
                    'Calc availableQty in UOM for product
                    Dim lUOMID As Long = 0
                    Dim dAvailQtyProdUOM As Decimal
                    For j As Integer = 0 To dvBinLocs.Count - 1

                        ' lUOMID starts at 0 and the view is sorted by ProductUOMID. The
                        ' stock-unit total is therefore converted once for each distinct product
                        ' unit, and rows that share a unit reuse that result.
                        If lUOMID <> dvBinLocs(j)("ProductUOMID") Then
                            lUOMID = dvBinLocs(j)("ProductUOMID")
                            dAvailQtyProdUOM = clsUnitOfMeasure.GetFromStockOnHandUOMQty(lUOMID, prevTotalReserved, typConnection)
                        End If
                        ' AvailQty is not a sort key of either view, so writing it does not
                        ' reorder the rows the outer loop is walking.
                        dvBinLocs(j)("AvailQty") = dAvailQtyProdUOM
                    Next

                End If
                drv = Nothing
            Next

            ' The rewritten AvailQty values are display figures, so AcceptChanges clears their
            ' modified state and the table reads as unchanged.
            ds.AcceptChanges()
            gcmlFunction.SetDefault(ds, "")

            Return ds

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Update the WMS_ProdWHBatchBin.ReservedQty by MFG_PickJobBatchBin.SOHQuantity
    ''' </summary>
    Public Shared Function GetSQL_UpdateReservations(typPickJobLine As DBStructure.cls_MFG_PickJobLine, ByVal typConnection As DBStructure.clsConnectionVars) As String
        ' Quantity is in the pick line's unit. Multiplying by _UOMConvQty gives stock units; for
        ' example, 2 with a factor of 12 gives 24. That amount is written into SOHQuantity on the
        ' object and added to the batch bin's reserved amount. The object must be saved afterwards
        ' so that GetSQL_RollbackReservations can subtract the same figure. The statements for all
        ' lines are joined into one string for the caller to run.
        Dim strSQL As String = ""
        Try
            Dim dQty As Decimal
            Dim lProdWHBatchBinID As Long
            Dim dConvQty As Decimal
            With typPickJobLine

                For i As Integer = 0 To .BatchBinLines.Count - 1

                    With .BatchBinLines(i)
                        lProdWHBatchBinID = .ProdWHBatchBinID
                        dQty = .Quantity
                        dConvQty = dQty * typPickJobLine._UOMConvQty
                        .SOHQuantity = dConvQty
                    End With
                    strSQL &= clsProductWarehouseBatchBin.GetSQL_IncreaseAmounts(dConvQty, 0, lProdWHBatchBinID, typConnection)
                Next

            End With


        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' An empty list succeeds without touching the database. Each insert runs in its own
    ''' ExecTransaction call so that Identity can be read straight after it. The loop stops at the
    ''' first failure and returns False, while rows inserted before it keep their new IDs. An
    ''' exception also gives False.
    ''' </summary>
    Public Shared Function SavePickJobBatchBins(typBatchBins As List(Of cls_MFG_PickJobBatchBin), ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim bResult As Boolean
        Try
            Dim sSQL As String = ""
            If typBatchBins.Count = 0 Then return true

            For i As Integer = 0 To typBatchBins.Count - 1
                sSQL = GetSQL_Insert_MFG_PickJobBatchBin(typBatchBins(i), typConnection) & vbNewLine
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bResult Then Exit For

                'Populate the ID into the line
                typBatchBins(i).ID = typConnection.dbcConnector.Identity
                If Not bResult Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return bResult
    End Function

End Class
