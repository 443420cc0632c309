' Loads, saves and builds SQL for the lines of a batch pick job, and turns those lines into stock
' transactions. SaveBatchPickJobLines is the write path. It first runs the rollback script, which
' releases reservations and deletes the job's old lines. It then inserts each line, reads back the
' new identity as the line ID, stamps that ID onto the line's bin lines and saves them. Finally it
' either refreshes reservations or, for an issue that is not a reversal, lowers the manufacturing
' committed stock. On the read side, GetSQL_FML_BatchPickJobLine is the shared SELECT that
' PopulateBatchPickJobLines maps into objects and GetFML_BatchPickJobLines rescales into each
' line's unit of measure. When an SQL builder fails, it returns an EXEC LogCriticalError call
' naming the method instead of the statement.
Imports DBConnector.DBConnector
Imports CentralHandlerLibrary.CentralHandlerLibrary
Imports System.Reflection
''' <summary>
''' Holds only shared functions. Every database call and error report goes through the connector and
''' handler carried in typConnection, so each method dereferences both.
''' </summary>
Public Class clsBatchPickJobLine
    ''' <summary>
    ''' Maps one row, chosen by lRow (default 0), of the first table into a new line object. If the
    ''' dataset is empty, the result is a fresh default object, not Nothing. If the empty check
    ''' reports an error or a conversion throws, the error goes to the handler and the partly filled
    ''' object is still returned. The return value alone therefore doesn't separate failure from an
    ''' empty row.
    ''' </summary>
    Shared Function Populate_FML_BatchPickJobLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_BatchPickJobLine
        Dim typFML_BatchPickJobLine As New cls_FML_BatchPickJobLine

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    '//No Rows
                Case DBConnector.TrueFalseErrorType.False
                    With typFML_BatchPickJobLine
                        With dtsDataset.Tables(0).Rows(lRow)
                            ' The stored columns use CLng, CDbl and CInt, so a DBNull in any of
                            ' them throws and lands in the catch. The joined lookup columns
                            ' further down go through ToString and Val instead, so a missing
                            ' product, UOM or stock row gives an empty string or 0 rather than an
                            ' error.
                            typFML_BatchPickJobLine.ID = CLng(.Item("ID"))
                            typFML_BatchPickJobLine.LineNumber = .Item("LineNumber").ToString
                            typFML_BatchPickJobLine.BatchPickJobID = CLng(.Item("BatchPickJobID"))
                            typFML_BatchPickJobLine.ProductID = CLng(.Item("ProductID"))
                            typFML_BatchPickJobLine.ProductUOMID = CLng(.Item("ProductUOMID"))
                            typFML_BatchPickJobLine.MixName = .Item("MixName").ToString
                            typFML_BatchPickJobLine.Quantity = CDbl(.Item("Quantity"))
                            typFML_BatchPickJobLine.SOHQuantity = CDbl(.Item("SOHQuantity"))
                            typFML_BatchPickJobLine.IsPackaging = CInt(.Item("IsPackaging"))
                            typFML_BatchPickJobLine.IsPrePack = CInt(.Item("IsPrePack"))
                            typFML_BatchPickJobLine.NeededQty = CDbl(.Item("NeededQty"))
                            typFML_BatchPickJobLine.NeededSOHQty = CDbl(.Item("NeededSOHQty"))
                            typFML_BatchPickJobLine.PendingQty = CDbl(.Item("PendingQty"))
                            ' These underscore fields read the aliases produced by
                            ' GetSQL_FML_BatchPickJobLine (UOMConvQty, ProductCode, ProductDesc,
                            ' ProductNonInv, BinLocationID, TraceabilityID). A dataset from a
                            ' query without these columns makes the Item lookups throw.
                            typFML_BatchPickJobLine._UOMConvQty = gcmlFunction.GetValue(.Item("UOMConvQty").ToString, 6)
                            typFML_BatchPickJobLine._ProductCode = .Item("ProductCode").ToString
                            typFML_BatchPickJobLine._ProductDesc = .Item("ProductDesc").ToString
                            typFML_BatchPickJobLine._ProductNonInv = Val(.Item("ProductNonInv").ToString)
                            typFML_BatchPickJobLine._BinLocationID = Val(.Item("BinLocationID").ToString)
                            typFML_BatchPickJobLine._TraceabilityID = Val(.Item("TraceabilityID").ToString)

                        End With
                    End With

                Case DBConnector.TrueFalseErrorType.Error
                    ' The error branch reports the connector's stored exception instead of
                    ' throwing, so execution still reaches the return of the default object.
                    typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), typConnection.dbcConnector.GetErrorException, vbCritical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), ex, vbCritical)

        End Try

        '//exit out

        Return typFML_BatchPickJobLine

    End Function
    ''' <summary>
    ''' Every existing line of the job is deleted and each line in PickJobLines is inserted again,
    ''' so all lines get new IDs on each save. Each step is its own ExecTransaction call, and the
    ''' method returns False at the first one that fails without running the rest. When bIsIssue is
    ''' False, reservations are refreshed for all lines. When it is True, only a job that is not a
    ''' reversal and has an outstanding view goes on to ReduceCommittments.
    ''' </summary>
    Shared Function SaveBatchPickJobLines(ByVal typBatchPickJob As cls_FML_BatchPickJob, ByVal typConnection As clsConnectionVars, Optional ByVal bIsIssue As Boolean = False) As Boolean
        Dim bReturn As Boolean
        Try
            Dim sSQL As String = ""

            '//Rollback any commitments already made and delete existing pick lines first.
            sSQL = clsBatchPickJobLine.GetSQL_RollbackCommitments(typBatchPickJob.ID, typConnection)
            ' The rollback has to run before the inserts; otherwise saving the same job twice
            ' would leave the old lines beside the new ones.
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturn = False Then Return False

            With typBatchPickJob
                '//Then save the pick job lines (which will make orderCommittments commitments for us)
                For i As Integer = 0 To typBatchPickJob.PickJobLines.Count - 1

                    With typBatchPickJob.PickJobLines(i)

                        .BatchPickJobID = typBatchPickJob.ID
                        ' SOHQuantity is recomputed from Quantity in the line's own UOM on every
                        ' save, so any value already on the object is overwritten before the
                        ' insert is built.
                        .SOHQuantity = CDbl(clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, CDec(.Quantity), typConnection))
                        ' The insert takes BatchPickJobID and SOHQuantity from the two assignments
                        ' just above, so those assignments must stay ahead of this call.
                        sSQL = clsBatchPickJobLine.GetSQL_Insert_FML_BatchPickJobLine(typBatchPickJob.PickJobLines.Item(i), typConnection)
                        bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                        If bReturn = False Then Return False

                        ' Identity is read straight after the insert, before any other statement
                        ' goes through the connector. The value becomes the parent key for the bin
                        ' lines below.
                        .ID = CLng(typConnection.dbcConnector.Identity)

                        Dim nSOHQuantity As Decimal
                        For ii As Integer = 0 To .BatchBinLines.Count - 1
                            ' Each bin line's quantity is converted to stock-on-hand units with
                            ' the parent line's UOM. The bin line is then pointed at the row just
                            ' inserted and at the job.
                            nSOHQuantity = CDec(.BatchBinLines(ii).Quantity)
                            nSOHQuantity = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, nSOHQuantity, typConnection)
                            .BatchBinLines(ii).SOHQuantity = CDbl(nSOHQuantity)
                            .BatchBinLines(ii).BatchPickJobLineID = .ID
                            .BatchBinLines(ii).BatchPickJobID = .BatchPickJobID
                        Next

                        ' A line with no bin lines still calls the bin save with an empty list,
                        ' and its result decides whether the loop continues.
                        bReturn = clsBatchPickJobBatchBin.SaveBatchPickJobBatchBins(.BatchBinLines, typConnection)
                        If bReturn = False Then Return False


                    End With

                Next

                If bIsIssue = False Then
                    bReturn = clsBatchPickJobLine.UpdateReservations(.PickJobLines, typConnection)
                Else
                    ' CBool treats any non-zero IsReversalFlag as a reversal. ReduceCommittments
                    ' filters _dtvOutstanding, so it only runs when that view is set.
                    If Not CBool(.IsReversalFlag) And Not ._dtvOutstanding Is Nothing Then
                        bReturn = clsBatchPickJobLine.ReduceCommittments(typBatchPickJob, typConnection)
                    End If
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), ex, vbCritical)
            Return False

        End Try

        ' bReturn holds the result of the last step that ran: the reservation update, the
        ' commitment reduction, or else the last bin save or the rollback. With no lines and an
        ' issue that skips the reduction, it is the rollback's result.
        Return bReturn

    End Function
    ''' <summary>
    ''' Builds the INSERT for one line from the object's current values. ID is left out because the
    ''' database assigns it, and SaveBatchPickJobLines reads it back through Identity. LineNumber
    ''' and MixName go through Str2SQL, while the numeric fields are concatenated as they are.
    ''' </summary>
    Shared Function GetSQL_Insert_FML_BatchPickJobLine(ByVal typFML_BatchPickJobLine As cls_FML_BatchPickJobLine, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typFML_BatchPickJobLine

                sSQL = " INSERT INTO [FML_BatchPickJobLine] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [LineNumber] "
                sSQL = sSQL & ", [BatchPickJobID] "
                sSQL = sSQL & ", [ProductID] "
                sSQL = sSQL & ", [ProductUOMID] "
                sSQL = sSQL & ", [MixName] "
                sSQL = sSQL & ", [Quantity] "
                sSQL = sSQL & ", [SOHQuantity] "
                sSQL = sSQL & ", [IsPackaging] "
                sSQL = sSQL & ", [IsPrePack] "
                sSQL = sSQL & ", [NeededQty] "
                sSQL = sSQL & ", [NeededSOHQty]"
                sSQL = sSQL & ", [PendingQty] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQL = sSQL & ", " & .BatchPickJobID
                sSQL = sSQL & ", " & .ProductID
                sSQL = sSQL & ", " & .ProductUOMID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.MixName)
                sSQL = sSQL & ", " & .Quantity
                sSQL = sSQL & ", " & .SOHQuantity
                sSQL = sSQL & ", " & .IsPackaging
                sSQL = sSQL & ", " & .IsPrePack
                sSQL = sSQL & ", " & .NeededQty
                sSQL = sSQL & ", " & .NeededSOHQty
                sSQL = sSQL & ", " & .PendingQty
                sSQL = sSQL & " ) "

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name) & "'"
            typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), ex, vbCritical)

        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Writes every stored column, not just changed ones, and matches on ID, so all fields of the
    ''' object must hold the values to be kept.
    ''' </summary>
    Shared Function GetSQL_Update_FML_BatchPickJobLine(ByVal typFML_BatchPickJobLine As cls_FML_BatchPickJobLine, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typFML_BatchPickJobLine

                sSQL = " UPDATE [FML_BatchPickJobLine] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQL = sSQL & ", [BatchPickJobID] = " & .BatchPickJobID
                sSQL = sSQL & ", [ProductID] = " & .ProductID
                sSQL = sSQL & ", [ProductUOMID] = " & .ProductUOMID
                sSQL = sSQL & ", [MixName] = " & typConnection.dbcConnector.Str2SQL(.MixName)
                sSQL = sSQL & ", [Quantity] = " & .Quantity
                sSQL = sSQL & ", [SOHQuantity] = " & .SOHQuantity
                sSQL = sSQL & ", [IsPackaging] = " & .IsPackaging
                sSQL = sSQL & ", [IsPrePack] = " & .IsPrePack
                sSQL = sSQL & ", [NeededQty] = " & .NeededQty
                sSQL = sSQL & ", [NeededSOHQty] = " & .NeededSOHQty
                sSQL = sSQL & ", [PendingQty] = " & .PendingQty
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name) & "'"
            typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), ex, vbCritical)

        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Deletes one line by its ID only; the statement touches no bin lines or reservations.
    ''' </summary>
    Shared Function GetSQL_Delete_FML_BatchPickJobLine(ByVal typFML_BatchPickJobLine As cls_FML_BatchPickJobLine, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [FML_BatchPickJobLine] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typFML_BatchPickJobLine.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name) & "'"
            typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), ex, vbCritical)

        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Shared SELECT for lines with product and UOM text, conversion quantity and warehouse stock
    ''' figures. sCondition is appended as-is after the last join, which already ends in a space, so
    ''' it can start directly with WHERE and may carry an ORDER BY.
    ''' </summary>
    Shared Function GetSQL_FML_BatchPickJobLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [FML_BatchPickJobLine].[ID] "
            sSQL = sSQL & ", [FML_BatchPickJobLine].[LineNumber] "
            sSQL = sSQL & ", [FML_BatchPickJobLine].[BatchPickJobID] "
            sSQL = sSQL & ", [FML_BatchPickJobLine].[ProductID] "
            sSQL = sSQL & ", [FML_BatchPickJobLine].[ProductUOMID] "
            sSQL = sSQL & ", [FML_BatchPickJobLine].[MixName] "
            sSQL = sSQL & ", [FML_BatchPickJobLine].[Quantity] "
            sSQL = sSQL & ", [FML_BatchPickJobLine].[SOHQuantity] "
            sSQL = sSQL & ", [FML_BatchPickJobLine].[IsPackaging] "
            sSQL = sSQL & ", [FML_BatchPickJobLine].[IsPrePack] "
            sSQL = sSQL & ", [FML_BatchPickJobLine].[NeededQty] "
            sSQL = sSQL & ", [FML_BatchPickJobLine].[NeededSOHQty]"
            sSQL = sSQL & ", [FML_BatchPickJobLine].[PendingQty] "
            ' RemainingQty is NeededQty minus Quantity. For example, needed 50 and picked 30 gives
            ' 20, and an over-pick gives a negative value.
            sSQL = sSQL & ", [FML_BatchPickJobLine].[NeededQty] - [FML_BatchPickJobLine].[Quantity] AS RemainingQty "
            sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode") '//ProductCode
            sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc") '//ProductDesc
            sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_UOM", "P_UOM_ML", "ProductUOMCode") '//ProductUOMCode
            sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "P_UOM", "P_UOM_ML", "ProductUOMDesc") '//UOM Description
            sSQL = sSQL & ", [ProductUOM].[ConversionQty] AS UOMConvQty "
            sSQL = sSQL & ", [Product].[TraceabilityID] "
            sSQL = sSQL & ", [Product].[NonInventoryItem] AS ProductNonInv "

            ' This reads the same stored column as SOHQuantity, so both start equal in every
            ' returned row.
            sSQL = sSQL & ", [FML_BatchPickJobLine].[SOHQuantity] AS [OrigSOHQuantity] "

            ' For example, SOH 100, committed 20, MFG committed 10 and stocktake 5 give an
            ' AvailQty of 65. The next columns fold the plain and MFG on-order and committed
            ' columns into one figure each, and GetFML_BatchPickJobLines works AvailQty out again
            ' from them.
            sSQL = sSQL & ", [WMS_ProdWH].[SOHQty] - [WMS_ProdWH].[CommittedQty] - [WMS_ProdWH].[MFGCommittedQty] - [WMS_ProdWH].[StocktakeQty] AS AvailQty" 'calculated field for AvailQty
            sSQL = sSQL & ", [WMS_ProdWH].[SOHQty] AS StockSOHQty "
            sSQL = sSQL & ", [WMS_ProdWH].[OnOrderQty] + [WMS_ProdWH].[MFGOnOrderQty] AS StockOnOrderQty "
            sSQL = sSQL & ", [WMS_ProdWH].[CommittedQty] + [WMS_ProdWH].[MFGCommittedQty] AS StockCommittedQty "
            sSQL = sSQL & ", [WMS_ProdWH].[StocktakeQty] "
            sSQL = sSQL & ", [WMS_ProdWH].[BinLocationID] "
            ' These constant columns are 0 in every row. The casts fix ProdWHBatchBinID as BigInt
            ' and StorageConversionQty as Decimal(18,6) in the resulting table, while the two UOM
            ' ID columns stay plain integers.
            sSQL = sSQL & ", CAST(0 AS BigInt) AS ProdWHBatchBinID "

            sSQL = sSQL & ", 0 AS SOH_UOMID "
            sSQL = sSQL & ", 0 AS Storage_UOMID "
            sSQL = sSQL & ", CAST(0 AS Decimal(18,6)) AS StorageConversionQty "

            sSQL = sSQL & " FROM [FML_BatchPickJobLine] " '[FML_BatchPickJobLine]
            ' All joins are LEFT JOINs, so a line is still returned when its job, stock, product
            ' or UOM row is missing. The joined columns are then NULL, which is why
            ' Populate_FML_BatchPickJobLine reads them through ToString and Val.
            sSQL = sSQL & " LEFT JOIN [FML_BatchPickJob] ON [FML_BatchPickJob].[ID] = [FML_BatchPickJobLine].[BatchPickJobID] " 'parent BatchPickJob header record
            sSQL = sSQL & " LEFT JOIN [WMS_ProdWH] ON (WMS_ProdWH.WarehouseID = FML_BatchPickJob.WarehouseID " 'WMS_ProdWH will always have the StockOnHand qty, which will return the records with SOH& Committed/OnOrder.
            ' ReduceCommittments uses the same warehouse, product and PrincipalID -1 match, so the
            ' stock figures read here come from the rows that method updates.
            sSQL = sSQL & " AND WMS_ProdWH.ProductID = FML_BatchPickJobLine.ProductID AND WMS_ProdWH.PrincipalID = " & -1 & ")"

            sSQL = sSQL & " LEFT JOIN [Product] ON [Product].[ID] = [FML_BatchPickJobLine].[ProductID] " '//Product
            sSQL = sSQL & " LEFT JOIN [Product_ML] ON ([Product_ML].[ProductID] = [Product].[ID] " '//Product_ML
            ' The Product_ML and Param_ML joins are narrowed to the handler's current language, so
            ' the ML field expressions pick up text in that language.
            sSQL = sSQL & " AND [Product_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL = sSQL & " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [FML_BatchPickJobLine].[ProductUOMID]" '//Product_UOM
            sSQL = sSQL & " LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [ProductUOM].[UOMID] " '//P_UOM
            sSQL = sSQL & " LEFT JOIN [Param_ML] AS [P_UOM_ML] ON ([P_UOM_ML].[ParamID] = [P_UOM].[ID]"
            sSQL = sSQL & " AND [P_UOM_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name) & "'"
            typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), ex, vbCritical)

        End Try
        Return sSQL

    End Function
    Shared Function GetSQL_BatchPickJobLineFromBatchLine(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  FML_BatchCardLine.[ID] "
            sSQL = sSQL & ",  ROW_NUMBER() OVER (ORDER BY FML_BatchCardLine.[ID]) AS LineNumber "
            sSQL = sSQL & ", FML_BatchCardLine.[ProductID] "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name) & "'"
            typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), ex, vbCritical)

        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Produces one script: the reservation rollback from clsBatchPickJobBatchBin first, then,
    ''' unless bDoNotDelete is True, a DELETE of every line with this job ID. bDoNotDelete is also
    ''' passed to the bin-line builder. The parts are joined with vbCrLf so SaveBatchPickJobLines
    ''' can run them in a single ExecTransaction call.
    ''' </summary>
    Shared Function GetSQL_RollbackCommitments(ByVal lBatchPickJobID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotDelete As Boolean = False) As String

        Dim sSQL As String = ""
        Try

            '//Call commitment removal function
            sSQL = sSQL & clsBatchPickJobBatchBin.GetSQL_RollbackReservations(lBatchPickJobID, bDoNotDelete, typConnection) & vbCrLf

            '//Now delete all existing lines
            If Not bDoNotDelete Then sSQL = sSQL & " DELETE FROM [FML_BatchPickJobLine] WHERE [BatchPickJobID] = " & lBatchPickJobID & vbCrLf & vbCrLf

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name) & "'"
            typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), ex, vbCritical)

        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Concatenates one reservation statement per line and runs them together in one
    ''' ExecTransaction call. Each piece is followed by vbCrLf, so any non-empty list sends a
    ''' script. An empty list returns True without touching the database.
    ''' </summary>
    Shared Function UpdateReservations(ByVal lstBatchPickJobLines As List(Of cls_FML_BatchPickJobLine), ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""

            For i As Integer = 0 To lstBatchPickJobLines.Count - 1
                sSQL = sSQL & clsBatchPickJobBatchBin.GetSQL_UpdateReservations(lstBatchPickJobLines(i), typConnection) & vbCrLf
            Next

            If sSQL.Length > 0 Then Return typConnection.dbcConnector.ExecTransaction(sSQL)
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), ex, vbCritical)
            Return False

        End Try

    End Function
    ''' <summary>
    ''' For an issue, lowers MFGCommittedQty on the warehouse stock row of each line's product. The
    ''' amount is the line quantity, capped at the Quantity of the first outstanding row for that
    ''' product. Each line runs its own UPDATE, and the method returns False at the first one that
    ''' fails.
    ''' </summary>
    Shared Function ReduceCommittments(ByVal typBatchPickJob As cls_FML_BatchPickJob, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String = ""
        Dim bReturn As Boolean
        Dim dblQty As Decimal

        Try

            With typBatchPickJob

                'loop through pick job lines and make a reservation on the underlying stock
                For i As Integer = 0 To .PickJobLines.Count - 1

                    'look at the dtvOutstanding View to find the reserved qty for this line (need the formula's outstanding reserved qty)
                    With .PickJobLines(i)

                        ' The filter is reset for every line and is left set on the caller's view
                        ' after the method returns.
                        typBatchPickJob._dtvOutstanding.RowFilter = "ProductID = " & typBatchPickJob.PickJobLines(i).ProductID

                        ' Example: with outstanding 40, a line of 50 reduces by 40, while a line
                        ' of 30 takes the else branch and reduces by 30.
                        If typBatchPickJob._dtvOutstanding.Count > 0 AndAlso (.Quantity > typBatchPickJob._dtvOutstanding(0)("Quantity")) Then
                            dblQty = typBatchPickJob._dtvOutstanding(0)("Quantity")
                        Else
                            ' A product missing from the outstanding view is shown to the user and
                            ' logged, but processing continues and the full line quantity is still
                            ' deducted.
                            If typBatchPickJob._dtvOutstanding.Count = 0 Then
                                Dim sHeader As String = "An item in this Batch Card does not seem to currently be in the underlying Formula, Product ID: "
                                Dim sNewError As String = sHeader & typBatchPickJob.PickJobLines(i).ProductID.ToString
                                typConnection.chlHandler.Msg_Handler(sNewError, MsgBoxStyle.Exclamation)
                                typConnection.chlHandler.LogError("clsBatchPickJobLine.ReduceCommittments", sNewError)
                            End If
                            dblQty = .Quantity

                        End If

                        'update the underlying stock with the amount to reduce the reserved qty by.
                        sSQL = "UPDATE WMS_ProdWH SET MFGCommittedQty = MFGCommittedQty - " & dblQty
                        sSQL = sSQL & " FROM WMS_ProdWH "
                        sSQL = sSQL & " WHERE WarehouseID = " & typBatchPickJob.WarehouseID
                        sSQL = sSQL & " AND ProductID = " & .ProductID
                        sSQL = sSQL & " AND PrincipalID = " & -1

                        bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If bReturn = False Then Return False

                    End With

                Next

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), ex, vbCritical)
            bReturn = False

        End Try

        Return bReturn

    End Function
    ''' <summary>
    ''' Returns the job's lines for display, with the stock columns restated in each line's UOM. The
    ''' SOHQuantity of rows in dtvCommittments for the same product is taken out of the committed
    ''' figure. An empty result goes through the same path as a filled one. After a reported error
    ''' the dataset is still returned, and only an exception gives Nothing.
    ''' </summary>
    Shared Function GetFML_BatchPickJobLines(ByVal lBatchPickJobID As Long, ByVal dtvCommittments As DataView, ByVal typConnection As clsConnectionVars) As DataSet
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_FML_BatchPickJobLine(typConnection, "" _
                    & " WHERE [FML_BatchPickJobLine].[BatchPickJobID] = " & lBatchPickJobID _
                    & " ORDER BY FML_BatchPickJobLine.ID")

            Dim dtsFML_BatchPickJob As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFML_BatchPickJob)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), typConnection.dbcConnector.GetErrorException(), vbCritical)

                Case Else

                    gcmlFunction.SetDefault(dtsFML_BatchPickJob, "")
                    gcmlFunction.MakeDefault(dtsFML_BatchPickJob, "")

                    'This copy the pick lines
                    With dtsFML_BatchPickJob

                        ' Two views share one table. The view sorted by ProductID drives the loop,
                        ' and the one sorted by ProductUOMID is filtered per product and used to
                        ' write the converted values back, so both change the same rows.
                        Dim dtvFML_BatchPickJobLine As New DataView(.Tables(0))
                        dtvFML_BatchPickJobLine.Sort = "ProductID"

                        Dim dtvFML_BatchPickJobLineUOM As New DataView(.Tables(0))
                        dtvFML_BatchPickJobLineUOM.Sort = "ProductUOMID"

                        Dim productID As Long
                        Dim productUOMID As Long
                        Dim uomConvQty As Decimal
                        Dim availQty As Decimal
                        Dim tempAvailQty As Decimal
                        Dim committedQty As Decimal
                        Dim sohQty As Decimal
                        Dim tempSohQty As Decimal
                        Dim tempCommittedQty As Decimal
                        Dim onOrderQty As Decimal
                        Dim tempOnOrderQty As Decimal
                        Dim stockTakeQty As Decimal
                        Dim tempStockTakeQty As Decimal

                        For lineNr As Integer = 0 To dtvFML_BatchPickJobLine.Count - 1
                            'new product? we need to store the new stocks and also sum the committments
                            If dtvFML_BatchPickJobLine(lineNr)("ProductID") <> productID Then
                                productID = CLng(dtvFML_BatchPickJobLine(lineNr)("ProductID"))

                                'actual values in stock
                                availQty = CDec(dtvFML_BatchPickJobLine(lineNr)("AvailQty"))
                                committedQty = CDec(dtvFML_BatchPickJobLine(lineNr)("StockCommittedQty"))
                                sohQty = CDec(dtvFML_BatchPickJobLine(lineNr)("StockSOHQty"))
                                onOrderQty = CDec(dtvFML_BatchPickJobLine(lineNr)("StockOnOrderQty"))
                                stockTakeQty = CDec(dtvFML_BatchPickJobLine(lineNr)("StocktakeQty"))

                                dtvFML_BatchPickJobLineUOM.RowFilter = "ProductID = " & productID
                                ' With no commitments view, the committed figure stays as read
                                ' from the query. Otherwise the view's RowFilter is changed here
                                ' and left set for the caller.
                                If Not dtvCommittments Is Nothing Then
                                    'find the committments used for this batchcard line
                                    dtvCommittments.RowFilter = "ProductID = " & productID
                                    'substract committments from stock qty's
                                    For committmentNR As Integer = 0 To dtvCommittments.Count - 1
                                        committedQty = CDec(committedQty - dtvCommittments(committmentNR)("SOHQuantity"))
                                    Next
                                End If
                                ' AvailQty is worked out again here as SOH minus the adjusted
                                ' committed quantity and the stocktake quantity, and it replaces
                                ' the value from the query. Example: SOH 100, committed 30 and own
                                ' commitments 10, with no stocktake quantity, give committed 20
                                ' and available 80.
                                availQty = CDec(sohQty - committedQty - stockTakeQty)

                                'now loop the lines for this product so that we can add the currect stock values (incl. buspartner committments)
                                productUOMID = 0
                                For uomLine As Integer = 0 To dtvFML_BatchPickJobLineUOM.Count - 1
                                    'new UOM?
                                    If dtvFML_BatchPickJobLineUOM(uomLine)("ProductUOMID") <> productUOMID Then
                                        productUOMID = CLng(dtvFML_BatchPickJobLineUOM(uomLine)("ProductUOMID"))
                                        uomConvQty = CDec(dtvFML_BatchPickJobLineUOM(uomLine)("UOMConvQty"))
                                        'convert the quantities
                                        If uomConvQty <> 0 Then
                                            ' Example: 80 available in base units with a
                                            ' conversion quantity of 4 shows as 20 in the line's
                                            ' UOM.
                                            tempAvailQty = CDec(availQty / uomConvQty)
                                            tempCommittedQty = CDec(committedQty / uomConvQty)
                                            tempSohQty = CDec(sohQty / uomConvQty)
                                            tempOnOrderQty = CDec(onOrderQty / uomConvQty)
                                            tempStockTakeQty = CDec(stockTakeQty / uomConvQty)
                                        End If
                                    End If
                                    dtvFML_BatchPickJobLineUOM(uomLine)("AvailQty") = tempAvailQty
                                    dtvFML_BatchPickJobLineUOM(uomLine)("StockCommittedQty") = tempCommittedQty
                                    dtvFML_BatchPickJobLineUOM(uomLine)("StockSOHQty") = tempSohQty
                                    dtvFML_BatchPickJobLineUOM(uomLine)("StockOnOrderQty") = tempOnOrderQty
                                    dtvFML_BatchPickJobLineUOM(uomLine)("StocktakeQty") = tempStockTakeQty
                                Next

                            End If

                        Next

                    End With

                    ' AcceptChanges marks the rewritten stock values as unchanged, so they don't
                    ' count as pending edits on the returned dataset.
                    dtsFML_BatchPickJob.AcceptChanges()
                    ' The default value is cleared first because a DataColumn refuses
                    ' AutoIncrement while it has a default. Rows added later then get generated
                    ' IDs counting up from the current tick count instead of from 0.
                    dtsFML_BatchPickJob.Tables(0).Columns("ID").DefaultValue = Nothing
                    dtsFML_BatchPickJob.Tables(0).Columns("ID").AutoIncrement = True
                    dtsFML_BatchPickJob.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks

            End Select

            Return dtsFML_BatchPickJob

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), ex, vbCritical)

        End Try

        Return Nothing

    End Function
    ''' <summary>
    ''' Appends the job's lines, each with its bin lines, to typBatchPickJob.PickJobLines without
    ''' clearing the list first, so a second call adds the same lines again. It returns True for an
    ''' empty result and after a reported query error; only an exception returns False.
    ''' </summary>
    Shared Function PopulateBatchPickJobLines(ByVal typBatchPickJob As cls_FML_BatchPickJob, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_FML_BatchPickJobLine(typConnection, "WHERE FML_BatchPickJobLine.BatchPickJobID = " & typBatchPickJob.ID & "ORDER BY FML_BatchPickJobLine.ID")
            Dim dtsFML_BatchPickJobLine As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFML_BatchPickJobLine)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case DBConnector.TrueFalseErrorType.False

                    'get the bin lines
                    Dim dtsBinLines As DataSet = clsBatchPickJobBatchBin.GetFML_BatchPickJobBatchBin(typBatchPickJob.ID, typBatchPickJob.StatusID, typConnection)
                    Dim dtvBinLines As New DataView(dtsBinLines.Tables(0))

                    With dtsFML_BatchPickJobLine

                        For i As Integer = 0 To .Tables(0).Rows.Count - 1

                            ' Row i of the dataset is mapped here, so the list order follows the
                            ' ORDER BY on line ID in the query.
                            Dim typPickJobLine As cls_FML_BatchPickJobLine = Populate_FML_BatchPickJobLine(dtsFML_BatchPickJobLine, typConnection, i)
                            typBatchPickJob.PickJobLines.Add(typPickJobLine)

                            'now get the related bin lines
                            dtvBinLines.RowFilter = "BatchPickJobLineID = " & typPickJobLine.ID
                            For binLine As Integer = 0 To dtvBinLines.Count - 1
                                typPickJobLine.BatchBinLines.Add(clsBatchPickJobBatchBin.Populate_FML_BatchPickJobBatchBin(dtvBinLines, binLine, typConnection))
                            Next

                        Next

                    End With

            End Select

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), ex, vbCritical)
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Builds two opposite stock transactions for each bin line. For a normal pick, a bin line with
    ''' Quantity 5 and SOHQuantity 10 gives -10/-5 at its bin and +10/+5 at lWIPBinLocationID. Qty
    ''' carries stock-on-hand units and TransactionQty carries the line's UOM, which is set as
    ''' UOMID. If an exception occurs, the transactions built up to that point are returned.
    ''' </summary>
    Shared Function PopulateStockTransactions(ByVal typBatchPickJob As cls_FML_BatchPickJob, ByVal lWIPBinLocationID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_StockTransaction)
        Dim lstStockTrans As New List(Of cls_WMS_StockTransaction)

        Try

            Dim typBatchPickLine As cls_FML_BatchPickJobLine
            Dim typBatchBinLine As cls_FML_BatchPickJobBatchBin
            Dim typStockTrans As cls_WMS_StockTransaction

            For lineNr As Integer = 0 To typBatchPickJob.PickJobLines.Count - 1

                typBatchPickLine = typBatchPickJob.PickJobLines(lineNr)

                'for each batchbinline we should add a batchcard issue
                For batchBinNr As Integer = 0 To typBatchPickLine.BatchBinLines.Count - 1

                    typBatchBinLine = typBatchPickLine.BatchBinLines(batchBinNr)

                    'the issue
                    typStockTrans = New cls_WMS_StockTransaction
                    ' PrincipalID -1 matches the stock rows read by the SELECT and updated by
                    ' ReduceCommittments.
                    typStockTrans.PrincipalID = -1
                    typStockTrans.WarehouseID = typBatchPickJob.WarehouseID
                    typStockTrans.ProductID = typBatchPickLine.ProductID
                    typStockTrans.GradeID = typBatchBinLine.GradeID
                    typStockTrans.ReferenceID = typBatchPickJob.ID
                    typStockTrans.UOMID = typBatchPickLine.ProductUOMID
                    typStockTrans.UseByDate = typBatchBinLine.UseByDate
                    typStockTrans.MfgDate = typBatchBinLine.MfgDate
                    typStockTrans.Serial_Batch = typBatchBinLine.SerialBatch
                    ' TransactionDate is the time this method runs, while DocumentDate comes from
                    ' the job's pick date.
                    typStockTrans.TransactionDate = Now
                    typStockTrans.DocumentDate = typBatchPickJob.PickDate
                    typStockTrans.TransactionType = StockTransType.BATCHCARDISSUE
                    typStockTrans.UserID = typConnection.chlHandler.UserID

                    'this is a reversal, the stock is moved into the WIP location
                    If CBool(typBatchPickJob.IsReversalFlag) Then
                        typStockTrans.BinLocationID = lWIPBinLocationID
                        typStockTrans._IsWIPLocation = True
                        typStockTrans.Qty = typBatchBinLine.SOHQuantity
                        typStockTrans.TransactionQty = typBatchBinLine.Quantity
                    Else
                        typStockTrans.BinLocationID = typBatchBinLine.BinLocationID '//related bin location from this company
                        typStockTrans._IsWIPLocation = False
                        typStockTrans.Qty = typBatchBinLine.SOHQuantity * -1
                        typStockTrans.TransactionQty = typBatchBinLine.Quantity * -1
                    End If

                    lstStockTrans.Add(typStockTrans)

                    'the batchcard transaction
                    typStockTrans = typStockTrans.Clone(typConnection)
                    typStockTrans.Qty = typStockTrans.Qty * -1
                    typStockTrans.TransactionQty = typStockTrans.TransactionQty * -1
                    If CBool(typBatchPickJob.IsReversalFlag) Then
                        typStockTrans.BinLocationID = typBatchBinLine.BinLocationID
                        typStockTrans._IsWIPLocation = False
                    Else
                        typStockTrans.BinLocationID = lWIPBinLocationID
                        typStockTrans._IsWIPLocation = True
                    End If

                    lstStockTrans.Add(typStockTrans)

                Next
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(If(MethodBase.GetCurrentMethod Is Nothing, "Anonymous Method", MethodBase.GetCurrentMethod.Name), ex, vbCritical)

        End Try

        Return lstStockTrans

    End Function

End Class
