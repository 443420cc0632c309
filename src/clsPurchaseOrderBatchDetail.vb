' Moves PurchaseOrderBatchDetail rows between DataView rows, cls_PurchaseOrderBatchDetail objects
' and SQL text, and posts a purchase order line's batch lines to the database.
' Populate_PurchaseOrderBatchDetail reads one row into an object. The GetSQL_ functions only build
' statements for callers to run, and each returns an EXEC LogCriticalError call instead when
' building fails. SaveBatchDetails converts each batch line's quantities with clsUnitOfMeasure,
' inserts the rows and adjusts on-order figures for plain orders. For receipts it then calls
' CreateTransactions, which builds stock transactions through PopulateTransaction, inserts them
' and only then updates stock levels. Failures are reported through
' typConnection.chlHandler.Err_Handler and are not rethrown.
Imports CentralHandlerLibrary

''' <summary>
''' Every member is Shared and the class keeps no state of its own, so each call gets its database
''' and error-handling context only through the typConnection argument.
''' </summary>
Public Class clsPurchaseOrderBatchDetail

    ''' <summary>
    ''' Always returns a new object, even on failure. iRow is a zero-based index into the view's
    ''' current filtered and sorted order. For example, with 3 rows in the view and iRow = 3, the
    ''' Count check fails and the object comes back with every field at its default, so ID is 0.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderBatchDetail(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_PurchaseOrderBatchDetail
        Dim typPurchaseOrderBatchDetail As New cls_PurchaseOrderBatchDetail

        Try
            ' A missing view or table is reported with whatever error the connector last recorded,
            ' not a new one. Exit Try then drops to the Return of the empty object.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            End If

            If dtvLines.Count > iRow Then
                With dtvLines(iRow)
                    ' CLng and CDbl throw on a DBNull value. The exception is caught below, and
                    ' fields assigned before the failing column keep their values, so the caller
                    ' can get a partly filled object back.
                    typPurchaseOrderBatchDetail.ID = CLng(.Item("ID"))
                    typPurchaseOrderBatchDetail.PurchaseOrderID = CLng(.Item("PurchaseOrderID"))
                    typPurchaseOrderBatchDetail.PurchaseOrderLineID = CLng(.Item("PurchaseOrderLineID"))
                    typPurchaseOrderBatchDetail.QtyOrdered = CDbl(.Item("QtyOrdered"))
                    typPurchaseOrderBatchDetail.SOHQtyOrdered = CDbl(.Item("SOHQtyOrdered"))
                    typPurchaseOrderBatchDetail.QtyReceived = CDbl(.Item("QtyReceived"))
                    typPurchaseOrderBatchDetail.SOHQtyReceived = CDbl(.Item("SOHQtyReceived"))
                    ' DBNull.ToString gives an empty string, so SerialBatch and Notes are never
                    ' Nothing after a successful read.
                    typPurchaseOrderBatchDetail.SerialBatch = .Item("SerialBatch").ToString
                    ' A NULL date leaves the property at whatever the new object already holds,
                    ' because the assignment is skipped.
                    If Not IsDBNull(.Item("UseByDate")) Then typPurchaseOrderBatchDetail.UseByDate = CDate(.Item("UseByDate"))
                    If Not IsDBNull(.Item("MfgDate")) Then typPurchaseOrderBatchDetail.MfgDate = CDate(.Item("MfgDate"))
                    typPurchaseOrderBatchDetail.GradeID = CLng(.Item("GradeID"))
                    typPurchaseOrderBatchDetail.BinLocationID = CLng(.Item("BinLocationID"))
                    typPurchaseOrderBatchDetail.QtyBackOrder = CDbl(.Item("QtyBackOrder"))
                    typPurchaseOrderBatchDetail.QtyConfirmed = CDbl(.Item("QtyConfirmed"))
                    typPurchaseOrderBatchDetail.SOHQtyConfirmed = CDbl(.Item("SOHQtyConfirmed"))
                    typPurchaseOrderBatchDetail.UnitCost = CDbl(.Item("UnitCost"))
                    typPurchaseOrderBatchDetail.Notes = .Item("Notes").ToString
                    typPurchaseOrderBatchDetail.PDAQtyReceived = CDbl(.Item("PDAQtyReceived"))
                    ' OrigQtyReceived is read only when the source query supplies it.
                    ' GetSQL_PurchaseOrderBatchDetail does not select it, so rows from that query
                    ' leave _OrigQtyReceived unset. CreateTransactions compares that field with
                    ' QtyReceived.
                    If dtvLines.Table.Columns.Contains("OrigQtyReceived") Then
                        If Not IsDBNull(.Item("OrigQtyReceived")) Then typPurchaseOrderBatchDetail._OrigQtyReceived = CDbl(.Item("OrigQtyReceived"))
                    End If
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPurchaseOrderBatchDetail

    End Function ' Populate_PurchaseOrderBatchDetail


    ''' <summary>
    ''' ID is left out so the database assigns it, and SaveBatchDetails reads it back from the
    ''' connector's Identity. The column list and the VALUES list both hold 17 entries in the same
    ''' order, so adding or moving a column means changing both lists together.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseOrderBatchDetail(ByVal typPurchaseOrderBatchDetail As cls_PurchaseOrderBatchDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typPurchaseOrderBatchDetail
                sSQL = " INSERT INTO [PurchaseOrderBatchDetail] "
                sSQL &= " ( "
                sSQL &= "  [PurchaseOrderID] "
                sSQL &= ", [PurchaseOrderLineID] "
                sSQL &= ", [QtyOrdered] "
                sSQL &= ", [SOHQtyOrdered] "
                sSQL &= ", [QtyReceived] "
                sSQL &= ", [SOHQtyReceived] "
                sSQL &= ", [SerialBatch] "
                sSQL &= ", [UseByDate] "
                sSQL &= ", [MfgDate] "
                sSQL &= ", [GradeID] "
                sSQL &= ", [BinLocationID] "
                sSQL &= ", [QtyBackOrder] "
                sSQL &= ", [QtyConfirmed] "
                sSQL &= ", [SOHQtyConfirmed] "
                sSQL &= ", [UnitCost] "
                sSQL &= ", [Notes] "
                sSQL &= ", [PDAQtyReceived] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Long IDs are concatenated directly because whole numbers carry no decimal
                ' separator. A Double formatted in a culture that uses a comma would turn 2.5 into
                ' "2,5" and split into two values, shifting every later column.
                sSQL &= "  " & .PurchaseOrderID
                sSQL &= ", " & .PurchaseOrderLineID
                ' Numbers are formatted with the invariant culture, so the decimal
                ' separator does not depend on the machine's regional settings.
                sSQL &= ", " & .QtyOrdered.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .SOHQtyOrdered.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .QtyReceived.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .SOHQtyReceived.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL &= ", " & .GradeID
                sSQL &= ", " & .BinLocationID
                sSQL &= ", " & .QtyBackOrder.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .QtyConfirmed.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .SOHQtyConfirmed.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .UnitCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & .PDAQtyReceived.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On any exception the whole text is replaced, so a caller that runs the result
            ' executes this logging call rather than a half-built INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function ' GetSQL_Insert_PurchaseOrderBatchDetail


    ''' <summary>
    ''' Writes every column except ID, which appears only in the WHERE clause. An object whose ID
    ''' was never loaded, for example one returned by Populate for a missing row, carries ID 0 and
    ''' updates only a row with that ID, if any.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseOrderBatchDetail(ByVal typPurchaseOrderBatchDetail As cls_PurchaseOrderBatchDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typPurchaseOrderBatchDetail
                sSQL = " UPDATE [PurchaseOrderBatchDetail] "
                sSQL &= " SET "
                sSQL &= "  [PurchaseOrderID] = " & .PurchaseOrderID
                sSQL &= ", [PurchaseOrderLineID] = " & .PurchaseOrderLineID
                sSQL &= ", [QtyOrdered] = " & .QtyOrdered.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [SOHQtyOrdered] = " & .SOHQtyOrdered.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [QtyReceived] = " & .QtyReceived.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [SOHQtyReceived] = " & .SOHQtyReceived.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                sSQL &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL &= ", [GradeID] = " & .GradeID
                sSQL &= ", [BinLocationID] = " & .BinLocationID
                sSQL &= ", [QtyBackOrder] = " & .QtyBackOrder.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [QtyConfirmed] = " & .QtyConfirmed.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [SOHQtyConfirmed] = " & .SOHQtyConfirmed.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [UnitCost] = " & .UnitCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [PDAQtyReceived] = " & .PDAQtyReceived.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function ' GetSQL_Update_PurchaseOrderBatchDetail


    ''' <summary>
    ''' Only the object's ID is used, so a fresh object with ID 0 targets only a row with ID 0.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseOrderBatchDetail(ByVal typPurchaseOrderBatchDetail As cls_PurchaseOrderBatchDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [PurchaseOrderBatchDetail] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPurchaseOrderBatchDetail.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function ' GetSQL_Delete_PurchaseOrderBatchDetail


    ''' <summary>
    ''' sCondition is appended verbatim. The FROM line already ends in a space, so passing "WHERE
    ''' [PurchaseOrderID] = 5" yields "... FROM [PurchaseOrderBatchDetail] WHERE [PurchaseOrderID] =
    ''' 5". An empty condition returns every row. OrigQtyReceived is not selected here.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderBatchDetail(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [PurchaseOrderID] "
            sSQL &= ", [PurchaseOrderLineID] "
            sSQL &= ", [QtyOrdered] "
            sSQL &= ", [SOHQtyOrdered] "
            sSQL &= ", [QtyReceived] "
            sSQL &= ", [SOHQtyReceived] "
            sSQL &= ", [SerialBatch] "
            sSQL &= ", [UseByDate] "
            sSQL &= ", [MfgDate] "
            sSQL &= ", [GradeID] "
            sSQL &= ", [BinLocationID] "
            sSQL &= ", [QtyBackOrder] "
            sSQL &= ", [QtyConfirmed] "
            sSQL &= ", [SOHQtyConfirmed] "
            sSQL &= ", [UnitCost] "
            sSQL &= ", [Notes] "
            sSQL &= ", [PDAQtyReceived] "
            sSQL &= " FROM [PurchaseOrderBatchDetail] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function ' GetSQL_PurchaseOrderBatchDetail


    ''' <summary>
    ''' Builds one batch of SQL. It subtracts from each matching WMS_ProdWHBatch row's OnOrderQty
    ''' the total SOHQtyOrdered that this purchase order's batch lines hold for that row's batch
    ''' key, then, unless bDoNotDelete is set, deletes the order's batch detail rows.
    ''' </summary>
    Public Shared Function GetSQL_RollbackPurchaseOrderBatchDetail(ByVal lPurchaseOrderID As Long, ByVal bDoNotDelete As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL &= " UPDATE " & vbNewLine
            sSQL &= " " & vbTab & "[WMS_ProdWHBatch] " & vbNewLine
            sSQL &= " SET " & vbNewLine
            sSQL &= " " & vbTab & "[OnOrderQty] = [OnOrderQty] - [BatchLines].[SOHQtyOrdered] " & vbNewLine
            sSQL &= " FROM" & vbNewLine
            sSQL &= " " & vbTab & "(" & vbNewLine
            sSQL &= "       SELECT "
            ' The subquery reaches the order through PurchaseOrderLine and sums SOHQtyOrdered per
            ' principal, warehouse, product, batch, grade and dates. For example, two lines for
            ' batch "A" with 10 and 5 become one row of 15, so an OnOrderQty of 100 drops once to
            ' 85.
            sSQL &= " " & vbTab & vbTab & "   SUM(PurchaseOrderBatchDetail.SOHQtyOrdered) AS SOHQtyOrdered "
            sSQL &= "        , [PurchaseOrder].PrincipalID " & vbNewLine
            sSQL &= "        , PurchaseOrder.WarehouseID " & vbNewLine
            sSQL &= "        , PurchaseOrderLine.ProductID " & vbNewLine
            sSQL &= "        , PurchaseOrderBatchDetail.SerialBatch " & vbNewLine
            sSQL &= "        , PurchaseOrderBatchDetail.UseByDate " & vbNewLine
            sSQL &= "        , PurchaseOrderBatchDetail.MfgDate " & vbNewLine
            sSQL &= "        , PurchaseOrderBatchDetail.GradeID " & vbNewLine
            sSQL &= " " & vbTab & vbTab & "FROM " & vbNewLine
            sSQL &= "           [PurchaseOrderBatchDetail] " & vbNewLine
            sSQL &= "       INNER JOIN [PurchaseOrderLine] ON PurchaseOrderLine.ID = PurchaseOrderBatchDetail.PurchaseOrderLineID " & vbNewLine
            sSQL &= "       INNER JOIN PurchaseOrder ON [PurchaseOrder].ID = [PurchaseOrderLine].[PurchaseOrderID] " & vbNewLine
            sSQL &= "       WHERE [PurchaseOrder].[ID] = " & lPurchaseOrderID & vbNewLine
            ' Grouping on every join key is what makes each WMS_ProdWHBatch row meet exactly one
            ' BatchLines row, so it is updated once with the summed amount rather than once per
            ' batch line.
            sSQL &= "       GROUP BY PurchaseOrder.PrincipalID, PurchaseOrder.WarehouseID, PurchaseOrderLine.ProductID, PurchaseOrderBatchDetail.SerialBatch "
            sSQL &= "       , PurchaseOrderBatchDetail.UseByDate, PurchaseOrderBatchDetail.MfgDate, PurchaseOrderBatchDetail.GradeID" & vbNewLine
            sSQL &= " " & vbTab & ") AS BatchLines" & vbNewLine
            sSQL &= " " & vbTab & "INNER JOIN" & vbNewLine
            sSQL &= " " & vbTab & "[WMS_ProdWHBatch] " & vbNewLine
            sSQL &= " " & vbTab & "ON " & vbNewLine
            sSQL &= " " & vbTab & "(" & vbNewLine
            sSQL &= " " & vbTab & vbTab & "[BatchLines].[PrincipalID] = [WMS_ProdWHBatch].[PrincipalID] " & vbNewLine
            sSQL &= " " & vbTab & vbTab & "AND" & vbNewLine
            sSQL &= " " & vbTab & vbTab & "[BatchLines].[WarehouseID] = [WMS_ProdWHBatch].[WarehouseID] " & vbNewLine
            sSQL &= " " & vbTab & vbTab & "AND" & vbNewLine
            sSQL &= " " & vbTab & vbTab & "[BatchLines].[ProductID] = [WMS_ProdWHBatch].[ProductID] " & vbNewLine
            sSQL &= " " & vbTab & vbTab & "AND" & vbNewLine
            ' The warehouse batch table names this column Serial_Batch, while the batch detail
            ' table uses SerialBatch.
            sSQL &= " " & vbTab & vbTab & "[BatchLines].[SerialBatch] = [WMS_ProdWHBatch].[Serial_Batch] " & vbNewLine
            sSQL &= " " & vbTab & vbTab & "AND" & vbNewLine
            sSQL &= "       [BatchLines].[GradeID] = [WMS_ProdWHBatch].[GradeID] " & vbNewLine
            sSQL &= " " & vbTab & vbTab & "AND" & vbNewLine
            ' The dates are also matched when both sides are NULL, because NULL = NULL is not true
            ' in SQL. Without this, batches without dates would never be reduced.
            sSQL &= " " & vbTab & vbTab & "([BatchLines].[UseByDate] = [WMS_ProdWHBatch].[UseByDate] " & vbNewLine
            sSQL &= "       OR ([BatchLines].[UseByDate] IS NULL AND [WMS_ProdWHBatch].[UseByDate] IS NULL))"
            sSQL &= " " & vbTab & vbTab & "AND" & vbNewLine
            sSQL &= " " & vbTab & vbTab & "([BatchLines].[MfgDate] = [WMS_ProdWHBatch].[MfgDate] " & vbNewLine
            sSQL &= "       OR ([BatchLines].[MfgDate] IS NULL AND [WMS_ProdWHBatch].[MfgDate] IS NULL))"
            sSQL &= " " & vbTab & ")" & vbNewLine
            ' The DELETE goes after the UPDATE because the UPDATE's subquery reads the very rows
            ' the DELETE removes. The DELETE filters on the batch row's own PurchaseOrderID
            ' column, not on the join used above.
            If Not bDoNotDelete Then
                sSQL &= " DELETE " & vbNewLine
                sSQL &= " FROM " & vbNewLine
                sSQL &= " " & vbTab & "[PurchaseOrderBatchDetail] " & vbNewLine
                sSQL &= " WHERE" & vbNewLine
                sSQL &= " " & vbTab & "[PurchaseOrderID] = " & lPurchaseOrderID & vbNewLine & vbNewLine
            End If


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' The query text is not built here. It is the SQL_Statement stored for the named grid, with
    ''' %PurchaseOrderID% and %LangID% replaced by their values; for example, an ID of 42 turns "=
    ''' %PurchaseOrderID%" into "= 42". An empty grid name returns Nothing without touching the
    ''' database.
    ''' </summary>
    Public Shared Function GetPurchaseOrderBatchDetails(ByVal lPurchaseOrderID As Long, ByVal typConnection As clsConnectionVars,
                                                Optional ByVal sGridName As String = "grdPurchaseOrderBatches") As DataView
        Try
            Dim sSQL As String = ""

            If sGridName = "" Then Return Nothing

            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridName), typConnection).SQL_Statement
            sSQL = sSQL.Replace("%PurchaseOrderID%", lPurchaseOrderID)
            sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            Dim dtvData As DataView = typConnection.dbcConnector.GetDataView(sSQL)
            ' On a failed load the connector's recorded error is reported and then cleared, so a
            ' later check does not report it again. The result, which is Nothing or a view without
            ' a table, is still returned to the caller.
            If dtvData Is Nothing OrElse dtvData.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            Else
                gcmlFunction.SetDefault(dtvData.Table.DataSet, "")
            End If

            Return dtvData

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns True at once when the line has no batch lines. Otherwise the result is the outcome
    ''' of the last statement run. The loop stops at the first failure, and statements already sent
    ''' for earlier lines are not undone here.
    ''' </summary>
    Public Shared Function SaveBatchDetails(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typLine As cls_PurchaseOrderLine,
                                            ByVal bEditingReceipted As Boolean,
                                            ByVal typConnection As clsConnectionVars) As Boolean
        ' bRes starts as False, so an exception before any statement runs returns False.
        Dim bRes As Boolean

        Try
            Dim dQtySOH As Decimal = 0
            Dim dQty As Decimal = 0
            Dim sSQL As String = ""
            Dim sSerialOrBatch As String = ""

            Dim iPriceType As Integer = CInt(clsParamVar.GetClass(typConnection, "PURCHASE_ORDER_TYPE", typPurchaseOrder.OrderTypeID, False).NumField1)

            With typLine
                If .BatchDetailLines.Count = 0 Then Return True

                For iCount As Integer = 0 To .BatchDetailLines.Count - 1
                    dQty = .BatchDetailLines(iCount).QtyOrdered
                    ' SOHQtyOrdered is always converted, even at zero. Confirmed and received
                    ' quantities of zero are set to 0 without calling the converter. The converted
                    ' values are written back onto the batch line before the INSERT, so the stored
                    ' row carries them.
                    dQtySOH = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, dQty, typConnection)
                    .BatchDetailLines(iCount).SOHQtyOrdered = dQtySOH

                    dQty = .BatchDetailLines(iCount).QtyConfirmed
                    If dQty = 0 Then
                        dQtySOH = 0
                    Else
                        dQtySOH = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, dQty, typConnection)
                    End If
                    .BatchDetailLines(iCount).SOHQtyConfirmed = dQtySOH

                    dQty = .BatchDetailLines(iCount).QtyReceived
                    If dQty = 0 Then
                        dQtySOH = 0
                    Else
                        dQtySOH = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, dQty, typConnection)
                    End If
                    .BatchDetailLines(iCount).SOHQtyReceived = dQtySOH

                    ' These are captured after the conversions, so dQtySOH here is the converted
                    ' ordered quantity, and that is the amount passed to the on-order update
                    ' below.
                    sSerialOrBatch = .BatchDetailLines(iCount).SerialBatch
                    dQtySOH = .BatchDetailLines(iCount).SOHQtyOrdered
                    Dim lGradeID As Long = .BatchDetailLines(iCount).GradeID
                    Dim dtUseByDate As Date = .BatchDetailLines(iCount).UseByDate
                    Dim dtMfgDate As Date = .BatchDetailLines(iCount).MfgDate

                    ' ##### 19-08-2015
                    ' add in the check to see if this is a lab test purchase order ...
                    If (.BatchDetailLines(iCount).QtyOrdered <> 0 OrElse .BatchDetailLines(iCount).QtyReceived <> 0) OrElse typLine._IsLabTestPurchaseOrder Then
                        ' Each line's INSERT runs in its own ExecTransaction call. The new row's
                        ' ID is read from Identity straight after, before any other statement runs
                        ' on the connector.
                        sSQL = GetSQL_Insert_PurchaseOrderBatchDetail(.BatchDetailLines(iCount), typConnection) & vbNewLine
                        bRes = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not bRes Then Exit For

                        .BatchDetailLines(iCount).ID = typConnection.dbcConnector.Identity
                    Else
                        ' A line with nothing ordered or received is not stored but still counts
                        ' as success. It keeps its existing ID and the loop goes on.
                        bRes = True
                    End If


                    ' On-order figures change only for plain orders, meaning not a receipt, not an
                    ' edit of a receipted order and not a lab test. This step also runs for
                    ' zero-quantity lines that were not inserted, passing their converted ordered
                    ' quantity of 0.
                    If Not typPurchaseOrder._IsReceipt _
                       AndAlso Not bEditingReceipted _
                       AndAlso Not typLine._IsLabTestPurchaseOrder Then

                        sSQL = clsProductWarehouseBatch.GetSQL_Update_OnOrderField(typPurchaseOrder.PrincipalID,
                                                                                typPurchaseOrder.WarehouseID,
                                                                                .ProductID,
                                                                                sSerialOrBatch,
                                                                                lGradeID,
                                                                                dtUseByDate,
                                                                                dtMfgDate,
                                                                                dQtySOH,
                                                                                typConnection,
                                                                                True) & vbNewLine
                        bRes = typConnection.dbcConnector.ExecTransaction(sSQL)

                        If Not bRes Then Exit For
                    End If

                Next iCount

                ' Stock is posted when receipting, or when editing a receipted order whose receipt
                ' details changed. Posting happens only if every statement above succeeded and the
                ' line is not a lab test. The non-short-circuit Or and And evaluate only property
                ' reads here.
                If typPurchaseOrder._IsReceipt _
                   Or (bEditingReceipted And typPurchaseOrder._ReceiptDetailsChanged) Then
                    If bRes AndAlso typLine._IsLabTestPurchaseOrder = False Then
                        bRes = CreateTransactions(typPurchaseOrder, typLine, bEditingReceipted, typConnection)
                    End If
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRes

    End Function ' SaveBatchDetails


    ''' <summary>
    ''' Collects every transaction first, then inserts them all and updates bin stock levels only if
    ''' the insert succeeded. Returns True when there is nothing to post. bAllowNegative is passed
    ''' to UpdateStockLevels.
    ''' </summary>
    Public Shared Function CreateTransactions(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typLine As cls_PurchaseOrderLine,
                                              ByVal bEditingReceipted As Boolean,
                                              ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRes As Boolean = True

        Try
            Dim typStockTrans As cls_WMS_StockTransaction
            Dim lstTrans As New List(Of cls_WMS_StockTransaction)
            Dim bAllowNegative As Boolean

            Dim typDefault As New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            ' Negative stock is allowed only when the ALLOW_NEGATIVE default equals the
            ' ID of the Yes row; any other value blocks it.
            If Val(typDefault.GetValue("ALLOW_NEGATIVE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = CDbl(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                bAllowNegative = True
            Else
                bAllowNegative = False
            End If

            For iCount As Integer = 0 To typLine.BatchDetailLines.Count - 1
                With typLine.BatchDetailLines(iCount)
                    ' Both branches require _NonInventory = 0, so batch lines of a non-inventory
                    ' product never produce a transaction.
                    If bEditingReceipted And typLine._NonInventory = 0 Then
                        ' here we need to check if the batch line was changed or created at the receipting phase
                        If Not (typLine.BatchDetailLines(iCount)._OrigBatchLine Is Nothing) Then
                            ' A change to any batch key (bin, grade, either date or batch number)
                            ' reverses the original line in full and posts the new line afresh.
                            ' For example, 10 received into bin 7 and moved to bin 9 gives -10 in
                            ' bin 7 and +10 in bin 9. If the new received quantity is 0, only the
                            ' reversal is posted.
                            If .BinLocationID <> ._OrigBatchLine.BinLocationID _
                               Or .GradeID <> ._OrigBatchLine.GradeID _
                               Or .MfgDate <> ._OrigBatchLine.MfgDate _
                               Or .UseByDate <> ._OrigBatchLine.UseByDate _
                               Or .SerialBatch <> ._OrigBatchLine.SerialBatch Then
                                ' if the batch line was changed then reverse the batch and create a new one ...
                                typStockTrans = PopulateTransaction(typPurchaseOrder, typLine, iCount, True, typConnection)
                                lstTrans.Add(typStockTrans)
                                If typLine.BatchDetailLines(iCount).QtyReceived > 0 Then
                                    typStockTrans = PopulateTransaction(typPurchaseOrder, typLine, iCount, False, typConnection)
                                    lstTrans.Add(typStockTrans)
                                End If
                            Else
                                ' The trigger compares _OrigQtyReceived, which is loaded from the
                                ' optional OrigQtyReceived column, while the amounts subtract
                                ' _OrigBatchLine's values. For example, an original 10 received
                                ' becoming 12 posts +2, and becoming 7 posts -3.
                                If typLine.BatchDetailLines(iCount)._OrigQtyReceived <> typLine.BatchDetailLines(iCount).QtyReceived Then
                                    typStockTrans = PopulateTransaction(typPurchaseOrder, typLine, iCount, False, typConnection)
                                    ' here we have to calculate the qty's different from the batch 
                                    typStockTrans.Qty = (typLine.BatchDetailLines(iCount).SOHQtyReceived - typLine.BatchDetailLines(iCount)._OrigBatchLine.SOHQtyReceived)
                                    typStockTrans.TransactionQty = (typLine.BatchDetailLines(iCount).QtyReceived - typLine.BatchDetailLines(iCount)._OrigBatchLine.QtyReceived)
                                    lstTrans.Add(typStockTrans)
                                End If
                            End If
                        Else
                            ' A line with no original was added during the edit, so it is posted
                            ' with its full received quantity, and no zero check is made here.
                            typStockTrans = PopulateTransaction(typPurchaseOrder, typLine, iCount, False, typConnection)
                            lstTrans.Add(typStockTrans)
                        End If
                    Else
                        ' A normal receipt posts only lines with a non-zero received quantity.
                        If typLine._NonInventory = 0 And typLine.BatchDetailLines(iCount).QtyReceived <> 0 Then
                            typStockTrans = PopulateTransaction(typPurchaseOrder, typLine, iCount, False, typConnection)
                            lstTrans.Add(typStockTrans)
                        End If
                    End If
                End With
            Next iCount

            ' The insert runs before the stock level update, and a failed insert skips the update,
            ' so levels are only adjusted for transactions that were stored.
            If lstTrans.Count > 0 Then
                bRes = clsStockTransaction.InsertStockTransactions(lstTrans, typConnection)

                If bRes Then
                    bRes = clsProductWarehouseBatchBin.UpdateStockLevels(lstTrans, typConnection, bAllowNegative, False)
                End If

            End If

            Return bRes

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function ' CreateTransactions


    ''' <summary>
    ''' With bReverseOrig set, the batch key and quantities come from _OrigBatchLine and are
    ''' negated. Principal, warehouse, product and UOMID always come from the current order and
    ''' line. Qty holds the SOH quantity and TransactionQty the quantity as entered. On an exception
    ''' the partly filled object is still returned, and the caller adds it to the list.
    ''' </summary>
    Private Shared Function PopulateTransaction(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typLine As cls_PurchaseOrderLine, ByVal iBatchLine As Integer, ByVal bReverseOrig As Boolean, ByVal typConnection As clsConnectionVars) As cls_WMS_StockTransaction
        Dim typStockTrans As New cls_WMS_StockTransaction

        Try
            Dim typBatchDetail As cls_PurchaseOrderBatchDetail
            If bReverseOrig Then
                typBatchDetail = typLine.BatchDetailLines(iBatchLine)._OrigBatchLine
            Else
                typBatchDetail = typLine.BatchDetailLines(iBatchLine)
            End If

            With typLine
                typStockTrans.PrincipalID = typPurchaseOrder.PrincipalID
                typStockTrans.ProductID = .ProductID
                typStockTrans.WarehouseID = typPurchaseOrder.WarehouseID
                typStockTrans.Serial_Batch = typBatchDetail.SerialBatch
                typStockTrans.BinLocationID = typBatchDetail.BinLocationID
                typStockTrans.GradeID = typBatchDetail.GradeID
                typStockTrans.UseByDate = typBatchDetail.UseByDate
                typStockTrans.MfgDate = typBatchDetail.MfgDate
                If bReverseOrig Then
                    ' For example, an original SOHQtyReceived of 24 and QtyReceived of 2 give Qty
                    ' -24 and TransactionQty -2 here.
                    typStockTrans.Qty = typBatchDetail.SOHQtyReceived * -1
                Else
                    typStockTrans.Qty = typBatchDetail.SOHQtyReceived
                End If
                ' TransactionDate is the current time of the save, while DocumentDate carries the
                ' order's ReceiptDate. The reference pair is the order ID and the batch detail's
                ' own PurchaseOrderLineID.
                typStockTrans.TransactionDate = Now
                typStockTrans.DocumentDate = typPurchaseOrder.ReceiptDate
                typStockTrans.ReferenceID = typPurchaseOrder.ID
                typStockTrans.ReferenceDetailLineID = typBatchDetail.PurchaseOrderLineID
                typStockTrans.TransactionType = StockTransType.STOCKRECEIPT
                typStockTrans.UserID = typConnection.chlHandler.UserID
                typStockTrans.UOMID = .ProductUOMID
                If bReverseOrig Then
                    typStockTrans.TransactionQty = typBatchDetail.QtyReceived * -1
                Else
                    typStockTrans.TransactionQty = typBatchDetail.QtyReceived
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typStockTrans

    End Function ' PopulateTransaction

End Class
