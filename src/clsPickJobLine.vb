' Loads, saves and reverses the lines of a manufacturing pick job, and turns them into stock
' transactions. A save runs in a fixed order. First it rolls back batch/bin reservations and
' deletes the job's lines. Then it inserts each line, copies the new identity onto that line's
' batch/bin lines and saves them. Last, it either rebuilds reservations or, on despatch, lowers
' the warehouse MFG committed quantity. Loading goes through GetSQL_MFG_PickJobLine, which joins
' product, unit of measure and warehouse stock figures; Populate_MFG_PickJobLine then maps single
' rows to objects. Errors go to the connection's handler: SQL builders return a LogCriticalError
' call, and Boolean methods return False.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA_Enums
''' <summary>
''' All members are Shared and take a clsConnectionVars, which supplies both the database connector
''' used for queries and the handler used for error reporting.
''' </summary>
Public Class clsPickJobLine

    ''' <summary>
    ''' Maps row lRow of the first table, the first row by default, onto a new object. It never
    ''' returns Nothing: on an empty dataset, a failed emptiness check or an exception, the caller
    ''' gets the object with whatever fields were set so far.
    ''' </summary>
    Public Shared Function Populate_MFG_PickJobLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_MFG_PickJobLine

        Dim typMFG_PickJobLine As New cls_MFG_PickJobLine

        Try
            'check that dataset is not empty
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                ' DatasetIsEmpty has three outcomes, so True, False and the error state each need
                ' their own branch. Here Exit Try skips the mapping and returns the fresh object.
                Case TrueFalseErrorType.True
                    'return empty class
                    Exit Try

                Case TrueFalseErrorType.False
                    'dataset is populated

                Case Else
                    'show error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' The error has already been reported above, so leaving the Try hands back an
                    ' unfilled object rather than reading a table that may not exist.
                    Exit Try

            End Select

            ' An lRow past the last row raises an exception, which the Catch reports. Fields
            ' assigned before the failing one stay set on the returned object.
            With dtsDataset.Tables(0).Rows(lRow)

                ' These columns are assigned directly and rely on implicit conversion, so a DBNull
                ' in any of them raises an exception. The later columns go through ToString
                ' instead.
                typMFG_PickJobLine.ID = .Item("ID")
                typMFG_PickJobLine.PickJobID = .Item("PickJobID")
                typMFG_PickJobLine.LineNumber = .Item("LineNumber").ToString
                typMFG_PickJobLine.ProductID = .Item("ProductID")
                typMFG_PickJobLine.ProductUOMID = .Item("ProductUOMID")
                typMFG_PickJobLine.Quantity = .Item("Quantity")
                typMFG_PickJobLine.SOHQuantity = .Item("SOHQuantity")
                typMFG_PickJobLine._UOMConvQty = gcmlFunction.GetValue(.Item("UOMConvQty").ToString, 6)
                typMFG_PickJobLine._ProductCode = .Item("ProductCode").ToString
                typMFG_PickJobLine._ProductDesc = .Item("ProductDesc").ToString
                ' Val of an empty string is 0, so a null NonInventoryItem from the left-joined
                ' Product table maps to the enum member with value 0.
                typMFG_PickJobLine._ProductNonInv = CType(Val(.Item("ProductNonInv").ToString), YesNoType) '02Jun2010MC
                'Â·6731 
                typMFG_PickJobLine._BinLocationID = CLng(Val(.Item("BinLocationID").ToString))


            End With

        Catch ex As Exception
            ' The handler is told which method failed through reflection, so the message names
            ' this method even when it is called from PopulatePickJobLines.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_PickJobLine

    End Function
    ''' <summary>
    ''' Requires typPickJob.ID to be set already, because every statement keys on it. Lines are
    ''' deleted and reinserted rather than updated, so each line and batch/bin line gets a new ID on
    ''' every save. Each step is sent in its own ExecTransaction call, and the method returns False
    ''' at the first one that fails.
    ''' </summary>
    Public Shared Function SavePickJobLines(ByVal typPickJob As cls_MFG_PickJob, ByVal typConnection As clsConnectionVars, Optional ByVal bDespatch As Boolean = False) As Boolean
        Dim bSuccess As Boolean
        Try
            Dim sSQL As String = ""
            Dim iLineCntr As Integer
            Dim iCntr As Integer
            Dim dTransactionQty As Decimal

            'First commit the new lines from the Grids
            sSQL = GetSQL_RollbackCommitments(typPickJob.ID, typConnection, False)
            ' bDoNotDelete is False here, so the batch also deletes the job's existing lines.
            ' Without this, a second save would insert every line again beside the first copies.
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSuccess = False Then
                Return False
            End If
            For iLineCntr = 0 To typPickJob.PickJobLines.Count - 1
                With typPickJob.PickJobLines(iLineCntr) 'CF01Oct2012MBC

                    .PickJobID = typPickJob.ID

                    ' The stored SOHQuantity is recomputed from the line's unit and quantity on
                    ' every save, so a quantity edited in the grid never keeps a stale converted
                    ' value.
                    .SOHQuantity = CDbl(clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, .Quantity, typConnection))

                    sSQL = GetSQL_Insert_MFG_PickJobLine(typPickJob.PickJobLines(iLineCntr), typConnection)
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bSuccess = False Then
                        Return False
                    End If

                    ' Identity is read straight after the insert because the batch/bin lines below
                    ' need the new line ID as their PickJobLineID. Another statement run between
                    ' the two could change the value returned.
                    .ID = typConnection.dbcConnector.Identity()

                    ' Each batch/bin quantity is converted with the parent line's unit, not its
                    ' own. The result is written to SOHQuantity, which PopulateStockTransactions
                    ' later uses as the physical quantity.
                    For iCntr = 0 To .BatchBinLines.Count - 1
                        dTransactionQty = CDec(.BatchBinLines(iCntr).Quantity)
                        dTransactionQty = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, dTransactionQty, typConnection)
                        .BatchBinLines(iCntr).SOHQuantity = CDbl(dTransactionQty)
                        .BatchBinLines(iCntr).PickJobLineID = .ID
                        .BatchBinLines(iCntr).PickJobID = .PickJobID
                    Next
                    ' This is called even when BatchBinLines is empty, so the outcome then depends
                    ' on how SavePickJobBatchBins treats an empty list.
                    bSuccess = clsPickJobBatchBin.SavePickJobBatchBins(.BatchBinLines, typConnection)
                    If bSuccess = False Then
                        Return False
                    End If
                End With 'CF01Oct2012MBC
            Next
            ' A normal save rebuilds reservations from the lines just written. A despatch instead
            ' lowers MFGCommittedQty in WMS_ProdWH through ReduceCommittments.
            If bDespatch = False Then
                bSuccess = UpdateReservations(typPickJob.PickJobLines, typConnection)
            Else
                bSuccess = ReduceCommittments(typPickJob, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        ' bSuccess holds the result of the last step reached: the reservation or commitment step
        ' when the loop completes, or False from the Catch.
        Return bSuccess
    End Function
    ''' <summary>
    ''' The ID column is left out so the database assigns it. LineNumber is the only value quoted
    ''' through Str2SQL; the numeric fields are written with CStr.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_PickJobLine(ByVal typMFG_PickJobLine As cls_MFG_PickJobLine, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            With typMFG_PickJobLine '0009SC/09Dec02

                strSQL = " INSERT INTO [MFG_PickJobLine] "
                strSQL += " ( "
                strSQL += "  [LineNumber] "
                strSQL += ", [PickJobID] "
                strSQL += ", [ProductID] "
                strSQL += ", [ProductUOMID] "
                strSQL += ", [Quantity] "
                strSQL += ", [SOHQuantity] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                strSQL += "  " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                strSQL += ", " & CStr(.PickJobID)
                strSQL += ", " & CStr(.ProductID)
                strSQL += ", " & CStr(.ProductUOMID)
                strSQL += ", " & CStr(.Quantity)
                strSQL += ", " & CStr(.SOHQuantity)
                strSQL += " ) "

            End With '0009SC/09Dec02

        Catch ex As Exception
            ' Replaces any partly built text, so the caller runs the logging procedure named after
            ' this method instead of a half-built INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Writes every stored column from the object and matches the row on ID alone, so the object's
    ''' ID must be the one the database assigned.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_PickJobLine(ByVal typMFG_PickJobLine As cls_MFG_PickJobLine, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            With typMFG_PickJobLine '0009SC/09Dec02

                strSQL = " UPDATE [MFG_PickJobLine] "
                strSQL += " SET "
                strSQL += "  [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                strSQL += ", [PickJobID] = " & CStr(.PickJobID)
                strSQL += ", [ProductID] = " & CStr(.ProductID)
                strSQL += ", [ProductUOMID] = " & CStr(.ProductUOMID)
                strSQL += ", [Quantity] = " & CStr(.Quantity)
                strSQL += ", [SOHQuantity] = " & CStr(.SOHQuantity)
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL += CStr(.ID)
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Deletes a single line by ID. Unlike GetSQL_RollbackCommitments, it leaves that line's
    ''' batch/bin reservations alone.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_PickJobLine(ByVal typMFG_PickJobLine As cls_MFG_PickJobLine, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try

            strSQL = " DELETE [MFG_PickJobLine] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & CStr(typMFG_PickJobLine.ID)

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after the last JOIN, so callers must include their own WHERE
    ''' and any ORDER BY. The empty default returns lines for every job. The aliases ProductCode,
    ''' ProductDesc, UOMConvQty, ProductNonInv and BinLocationID are the names
    ''' Populate_MFG_PickJobLine reads.
    ''' </summary>
    Public Shared Function GetSQL_MFG_PickJobLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL += "  [MFG_PickJobLine].[ID] "
            strSQL += ", [MFG_PickJobLine].[PickJobID] "
            strSQL += ", [MFG_PickJobLine].[LineNumber] "
            strSQL += ", [MFG_PickJobLine].[ProductID] "
            strSQL += ", [MFG_PickJobLine].[ProductUOMID] "

            strSQL += ", [MFG_PickJobLine].[Quantity] "
            strSQL += ", [MFG_PickJobLine].[SOHQuantity] "

            ' GetSQL_MLField produces the text for each language-dependent column under the alias
            ' given last; the joins below use the matching table aliases Product_ML and P_UOM_ML.
            strSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            strSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")
            strSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_UOM", "P_UOM_ML", "ProductUOMCode")
            strSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "P_UOM", "P_UOM_ML", "ProductUOMDesc")
            strSQL += ", [ProductUOM].[ConversionQty] AS UOMConvQty "

            strSQL += ", [Product].[TraceabilityID] "
            strSQL += ", [Product].[NonInventoryItem] AS ProductNonInv "
            ' A second copy of SOHQuantity under another name; none of the code in this class
            ' changes it after loading.
            strSQL += ", [MFG_PickJobLine].[SOHQuantity] AS [OrigSOHQuantity] "
            ' Available is stock on hand less both committed figures and the stocktake quantity.
            ' For example, SOH 100, committed 10, MFG committed 25 and stocktake 5 give 60. With
            ' no WMS_ProdWH row the result is null.
            strSQL += ", [WMS_ProdWH].[SOHQty] - [WMS_ProdWH].[CommittedQty] - [WMS_ProdWH].[MFGCommittedQty] - [WMS_ProdWH].[StocktakeQty] AS AvailQty"

            strSQL += ", [WMS_ProdWH].[SOHQty] AS StockSOHQty "
            strSQL += ", [WMS_ProdWH].[OnOrderQty] + [WMS_ProdWH].[MFGOnOrderQty] AS StockOnOrderQty "
            strSQL += ", [WMS_ProdWH].[CommittedQty] + [WMS_ProdWH].[MFGCommittedQty] AS StockCommittedQty "
            strSQL += ", [WMS_ProdWH].[StocktakeQty] "
            strSQL += ", [WMS_ProdWH].[BinLocationID] "

            ' Constant zero columns typed as BigInt and Int, so every result carries these two
            ' columns with fixed types whatever the data.
            strSQL += ", CAST(0 AS BigInt) AS ProdWHBatchBinID "
            strSQL += ", CAST(0 AS Int) AS VariationNotApplied "


            strSQL += " FROM [MFG_PickJobLine] "
            strSQL += " LEFT JOIN [MFG_PickJob] ON MFG_PickJob.[ID] = MFG_PickJobLine.PickJobID "
            ' The stock row is matched on the job's warehouse, the line's product and PrincipalID
            ' -1. ReduceCommittments and PopulateStockTransactions use the same -1, so all three
            ' touch the same stock record.
            strSQL += " LEFT JOIN [WMS_ProdWH] ON (WMS_ProdWH.WarehouseID = MFG_PickJob.WarehouseID "
            strSQL += " AND WMS_ProdWH.ProductID = MFG_PickJobLine.ProductID AND WMS_ProdWH.PrincipalID = "
            strSQL += CStr(-1) & ")"
            strSQL += " LEFT JOIN [Product] ON [Product].[ID] = [MFG_PickJobLine].[ProductID] "
            strSQL += " LEFT JOIN [Product_ML] ON ([Product_ML].[ProductID] = [Product].[ID] "
            ' Restricting Product_ML to the handler's current language keeps the join at one row
            ' per line, provided there is one translation per language.
            strSQL += " AND [Product_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            strSQL += " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [MFG_PickJobLine].[ProductUOMID]"
            strSQL += " LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [ProductUOM].[UOMID] "
            strSQL += " LEFT JOIN [Param_ML] AS [P_UOM_ML] ON ([P_UOM_ML].[ParamID] = [P_UOM].[ID]"
            strSQL += " AND [P_UOM_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            strSQL += sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return strSQL

    End Function

    ''' <summary>
    ''' The batch/bin rollback text is always included. The DELETE of every line in the job is added
    ''' only when bDoNotDelete is False. The parts are separated by newlines so the result runs as
    ''' one batch.
    ''' </summary>
    Public Shared Function GetSQL_RollbackCommitments(ByVal lPickJobID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotDelete As Boolean = False) As String
        Dim sSQL As String = ""
        Try

            sSQL = sSQL & clsPickJobBatchBin.GetSQL_RollbackReservations(lPickJobID, bDoNotDelete, typConnection) & vbNewLine
            If bDoNotDelete = False Then
                sSQL = sSQL & " DELETE FROM [MFG_PickJobLine] WHERE [PickJobID] = " & lPickJobID & vbNewLine & vbNewLine
            End If
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds one combined batch from the reservation statement of each line and sends it in a
    ''' single ExecTransaction call, so all lines succeed or fail together at that call.
    ''' </summary>
    Public Shared Function UpdateReservations(ByVal lstPickJobLines As List(Of cls_MFG_PickJobLine), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim iCntr As Integer

            For iCntr = 0 To lstPickJobLines.Count - 1
                sSQL = sSQL & clsPickJobBatchBin.GetSQL_UpdateReservations(lstPickJobLines(iCntr), typConnection) & vbNewLine
            Next
            ' Each pass appends vbNewLine, so the length is zero only when the list is empty. An
            ' empty list returns True without touching the database.
            If sSQL.Length > 0 Then
                Return typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                Return True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    Public Shared Function ReduceCommittments(ByVal typPickJob As cls_MFG_PickJob, ByVal typConnection As clsConnectionVars) As Boolean
        ' With no lines the loop never runs and bSuccess keeps its default of False, so the method
        ' returns False.
        Dim bSuccess As Boolean
        Try
            Dim sSQL As String = ""
            Dim iLineCntr As Integer
            Dim dReduceCommitQty As Decimal
            For iLineCntr = 0 To typPickJob.PickJobLines.Count - 1
                With typPickJob.PickJobLines(iLineCntr)
                    ' This changes the filter on the job's own view, which is left filtered on the
                    ' last line's product after the method returns.
                    typPickJob._dtvOutstanding.RowFilter = "ProductID = " & typPickJob.PickJobLines(iLineCntr).ProductID
                    If typPickJob._dtvOutstanding.Count > 0 AndAlso .Quantity > typPickJob._dtvOutstanding.Item(0).Item("Quantity") Then
                        dReduceCommitQty = CDec(typPickJob._dtvOutstanding.Item(0).Item("Quantity"))
                    Else
                        ' A product missing from the outstanding view is reported and logged, but
                        ' its full line quantity is still taken off the committed figure.
                        If typPickJob._dtvOutstanding.Count = 0 Then
                            Dim sMess As String = "An item in this Job does not seem to currently be in the underlying Bill of Material, ID: " & _
                                                  typPickJob.PickJobLines.Item(iLineCntr).ProductID.ToString
                            typConnection.chlHandler.Msg_Handler(sMess, MsgBoxStyle.Exclamation)
                            typConnection.chlHandler.LogError("clsPickJobLine.ReduceCommittments", sMess)
                        End If
                        dReduceCommitQty = CDec(.Quantity)
                    End If
                    ' One UPDATE per line, each sent in its own call. The method stops at the
                    ' first failure, leaving earlier lines already sent.
                    sSQL = "UPDATE WMS_ProdWH SET MFGCommittedQty = MFGCommittedQty - " & dReduceCommitQty
                    sSQL = sSQL & " FROM WMS_ProdWH "
                    sSQL = sSQL & " WHERE WarehouseID = " & typPickJob.WarehouseID
                    sSQL = sSQL & " AND ProductID = " & .ProductID
                    sSQL = sSQL & " AND PrincipalID = " & -1
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bSuccess = False Then
                        Return False
                    End If
                End With
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Returns the job's lines as a DataSet for editing, with the stock figure columns rewritten
    ''' per product. The product's own commitments are removed from committed, available is rebuilt,
    ''' and every figure is divided by each row's unit conversion. If an exception occurs, the
    ''' function value is never assigned and Nothing is returned.
    ''' </summary>
    Public Shared Function GetMFG_PickJobLines(ByVal lPickJobID As Long, ByVal dtvCommittments As DataView, ByVal typConnection As clsConnectionVars) As DataSet
        Try
            Dim strSQL As String
            Dim dtsDataSet As DataSet
            Dim iCntr As Integer
            Dim lLastProdID As Long
            Dim lLastUOMID As Long = 0
            Dim dLastUOMQty As Decimal
            Dim dNewConvQtyAvailQty As Decimal
            Dim dNewConvQtyCommitQty As Decimal
            Dim dNewConvQtySOHQty As Decimal
            Dim dNewConvQtyOnOrderQty As Decimal
            Dim dNewConvQtyStockTakeQty As Decimal
            Dim dvBinView, dvTotalView As DataView
            Dim iCntr2 As Integer
            Dim dStockTakeQty As Decimal
            Dim dAvailQty As Decimal
            Dim dCommitQty As Decimal
            Dim dSOHQty As Decimal
            Dim dOnOrderQty As Decimal

            strSQL = ""

            strSQL = GetSQL_MFG_PickJobLine(typConnection, "WHERE MFG_PickJobLine.PickJobID = " & lPickJobID & "ORDER BY MFG_PickJobLine.ID")

            dtsDataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)

                ' Empty and populated results follow the same path. An empty table skips the loop
                ' but still gets the ID column set up below.
                Case TrueFalseErrorType.True, TrueFalseErrorType.False
                    'reset lookups to default
                    gcmlFunction.SetDefault(dtsDataSet, "")
                    gcmlFunction.MakeDefault(dtsDataSet, "")

                    ' Two views share one table. dvTotalView, sorted by ProductID, visits each
                    ' product once. dvBinView, filtered to that product and sorted by unit, writes
                    ' the converted figures back into the same rows.
                    dvTotalView = New DataView(dtsDataSet.Tables(0))
                    dvTotalView.Sort = "ProductID"

                    dvBinView = New DataView(dtsDataSet.Tables(0))
                    dvBinView.Sort = "ProductUOMID"

                    For iCntr = 0 To dvTotalView.Count - 1
                        ' lLastProdID starts at 0, so the first product is always processed unless
                        ' its ID is 0. Later rows of a product already handled are skipped.
                        If dvTotalView.Item(iCntr).Item("ProductID") <> lLastProdID Then
                            lLastProdID = dvTotalView.Item(iCntr).Item("ProductID")

                            'Total Qty for this ProdID
                            dAvailQty = CDec(dvTotalView.Item(iCntr).Item("AvailQty"))
                            dCommitQty = CDec(dvTotalView.Item(iCntr).Item("StockCommittedQty"))
                            dSOHQty = CDec(dvTotalView.Item(iCntr).Item("StockSOHQty"))
                            dOnOrderQty = CDec(dvTotalView.Item(iCntr).Item("StockOnOrderQty"))
                            dStockTakeQty = CDec(dvTotalView.Item(iCntr).Item("StocktakeQty"))

                            'Remove this orders committment from the available figure.
                            dvBinView.RowFilter = "ProductID = " & lLastProdID
                            ' dtvCommittments may be Nothing, and then committed stays as loaded.
                            ' Otherwise its filter is changed and left on the last product
                            ' processed.
                            If Not dtvCommittments Is Nothing Then
                                dtvCommittments.RowFilter = "ProductID = " & lLastProdID
                                For iCntr2 = 0 To dtvCommittments.Count - 1
                                    dCommitQty = dCommitQty - dtvCommittments.Item(iCntr2).Item("SOHQuantity")
                                Next
                            End If
                            ' Available is rebuilt as stock on hand less the adjusted committed
                            ' figure and the stocktake quantity. For example, SOH 120 and committed
                            ' 50, with this order's own lines committing 20 and no stocktake
                            ' quantity, gives committed 30 and available 90.
                            dAvailQty = dSOHQty - dCommitQty - dStockTakeQty

                            ' Resetting to 0 makes the first unit of each product trigger a fresh
                            ' conversion, even if the previous product ended on the same unit ID.
                            lLastUOMID = 0
                            For iCntr2 = 0 To dvBinView.Count - 1
                                If lLastUOMID <> dvBinView.Item(iCntr2).Item("ProductUOMID") Then
                                    lLastUOMID = dvBinView.Item(iCntr2).Item("ProductUOMID")
                                    dLastUOMQty = CDec(dvBinView.Item(iCntr2).Item("UOMConvQty"))
                                    ' A zero conversion skips the division, so those rows receive
                                    ' whatever converted values were last computed, from an
                                    ' earlier unit or product.
                                    If dLastUOMQty <> 0 Then
                                        ' Figures are held in stock-on-hand units and shown in the
                                        ' line's unit. For example, available 90 with a conversion
                                        ' of 12 gives 7.5.
                                        dNewConvQtyAvailQty = dAvailQty / dLastUOMQty
                                        dNewConvQtyCommitQty = dCommitQty / dLastUOMQty
                                        dNewConvQtySOHQty = dSOHQty / dLastUOMQty
                                        dNewConvQtyOnOrderQty = dOnOrderQty / dLastUOMQty
                                        dNewConvQtyStockTakeQty = dStockTakeQty / dLastUOMQty
                                    End If
                                End If
                                dvBinView.Item(iCntr2).Item("AvailQty") = dNewConvQtyAvailQty
                                dvBinView.Item(iCntr2).Item("StockCommittedQty") = dNewConvQtyCommitQty
                                dvBinView.Item(iCntr2).Item("StockSOHQty") = dNewConvQtySOHQty
                                dvBinView.Item(iCntr2).Item("StockOnOrderQty") = dNewConvQtyOnOrderQty
                                dvBinView.Item(iCntr2).Item("StocktakeQty") = dNewConvQtyStockTakeQty

                            Next
                        End If

                    Next

                    'Accept changes before 19Feb03dn
                    dtsDataSet.AcceptChanges()

                Case Else
                    'show error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

            'ensure that the ID column in the dataset can autoIncrement.
            '26Jan2006JN****************
            dtsDataSet.Tables(0).Columns("ID").DefaultValue = Nothing
            ' The seed is the current clock tick count, so rows added in the grid get IDs starting
            ' far above those read from the table, not from 0.
            dtsDataSet.Tables(0).Columns("ID").AutoIncrement = True
            dtsDataSet.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks
            '***************************

            GetMFG_PickJobLines = dtsDataSet

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Appends the job's lines and their batch/bin lines to the existing lists without clearing
    ''' them first. It returns True after an empty result or a reported query error, and False only
    ''' when an exception is thrown.
    ''' </summary>
    Public Shared Function PopulatePickJobLines(ByVal typMfgPickJob As cls_MFG_PickJob, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String = ""

        Try
            Dim dstLines As DataSet
            sSQL = GetSQL_MFG_PickJobLine(typConnection, "WHERE MFG_PickJobLine.PickJobID = " & typMfgPickJob.ID & "ORDER BY MFG_PickJobLine.ID")

            dstLines = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstLines)

                Case TrueFalseErrorType.True
                    'Do Nothing

                Case TrueFalseErrorType.False
                    Dim iCntr2 As Integer
                    ' All batch/bin rows for the job are fetched in one call. The loop then
                    ' narrows the same view by PickJobLineID for each line.
                    Dim dsBinLines As DataSet = clsPickJobBatchBin.GetMFG_PickJobBatchBin(typMfgPickJob.ID, typMfgPickJob.StatusID, typConnection)
                    Dim dvBinLines As New DataView(dsBinLines.Tables(0))
                    For iCntr As Integer = 0 To dstLines.Tables(0).Rows.Count - 1
                        ' Each call repeats the emptiness check on the whole dataset before
                        ' mapping row iCntr.
                        Dim typLine As cls_MFG_PickJobLine = Populate_MFG_PickJobLine(dstLines, typConnection, iCntr)
                        typMfgPickJob.PickJobLines.Add(typLine)
                        dvBinLines.RowFilter = "PickJobLineID = " & typLine.ID
                        For iCntr2 = 0 To dvBinLines.Count - 1
                            ' The index is into the filtered view, so 0 is the first batch/bin row
                            ' of the current line, not of the job.
                            typLine.BatchBinLines.Add(clsPickJobBatchBin.Populate_MFG_PickJobBatchBin(dvBinLines, typConnection, iCntr2))
                        Next
                    Next

                Case Else
                    'show error
                    '11Dec2012MC start
                    'ex.Message contains no error description as there was no exception to be caught. Use GetErrorException() in dbc instead.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function
    ''' <summary>
    ''' For each batch/bin line, builds a pair of MFGJOBISSUE transactions that move stock from the
    ''' picked bin to lWIPBinLocationID. For example, SOHQuantity 24 and Quantity 2 give Qty -24 and
    ''' TransactionQty -2 at the bin, then +24 and +2 at the WIP bin. After an exception, the pairs
    ''' built so far are returned.
    ''' </summary>
    Public Shared Function PopulateStockTransactions(ByVal typPickJob As cls_MFG_PickJob, ByVal lWIPBinLocationID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_StockTransaction)
        Dim lstStockTrans As New List(Of cls_WMS_StockTransaction)
        Try
            For iLineCntr As Integer = 0 To typPickJob.PickJobLines.Count - 1
                With typPickJob.PickJobLines(iLineCntr)
                    For iBinLineCntr As Integer = 0 To .BatchBinLines.Count - 1
                        Dim typStockTrans As New cls_WMS_StockTransaction
                        typStockTrans.PrincipalID = -1
                        typStockTrans.WarehouseID = typPickJob.WarehouseID
                        typStockTrans.ProductID = .ProductID
                        typStockTrans.GradeID = .BatchBinLines(iBinLineCntr).GradeID
                        typStockTrans.BinLocationID = .BatchBinLines(iBinLineCntr).BinLocationID
                        typStockTrans.ReferenceID = typPickJob.ID
                        typStockTrans.UOMID = .ProductUOMID
                        typStockTrans.UseByDate = .BatchBinLines(iBinLineCntr).UseByDate
                        typStockTrans.MfgDate = .BatchBinLines(iBinLineCntr).MfgDate
                        ' Qty uses the converted stock-on-hand figure set during save, while
                        ' TransactionQty keeps the quantity in the line's unit, given by UOMID.
                        typStockTrans.Qty = .BatchBinLines(iBinLineCntr).SOHQuantity * -1 'Note: in Pick Job, the SOHQuantity is the Physical quantity.
                        typStockTrans.TransactionQty = .BatchBinLines(iBinLineCntr).Quantity * -1
                        typStockTrans.Serial_Batch = .BatchBinLines(iBinLineCntr).SerialBatch
                        typStockTrans.TransactionDate = Now
                        typStockTrans.DocumentDate = typPickJob.PickDate
                        typStockTrans.TransactionType = StockTransType.MFGJOBISSUE
                        typStockTrans.UserID = typConnection.chlHandler.UserID
                        '30Jun2015TM start
                        '·9246 - MFG. Pick Job and Consumption - Variations quantities on the WIP location are negative
                        lstStockTrans.Add(typStockTrans)

                        ' The second entry starts from a Clone of the first. Both signs are then
                        ' flipped and the bin changed, so the pair nets to zero across the two
                        ' locations.
                        typStockTrans = typStockTrans.Clone(typConnection)
                        typStockTrans.Qty *= -1
                        typStockTrans.TransactionQty *= -1
                        typStockTrans.BinLocationID = lWIPBinLocationID
                        typStockTrans._IsWIPLocation = True
                        lstStockTrans.Add(typStockTrans)
                        '30Jun2015TM end
                    Next
                End With
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstStockTrans
    End Function
End Class
