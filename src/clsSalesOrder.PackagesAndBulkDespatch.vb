' Shared sales-order helpers that move an order to another warehouse, build SQL for stock still to
' be packaged, record packages, release locks and assignments, create back-order lines, and check
' orders before a bulk despatch, which BulkDespatch then performs. GetSQL_PackageExtraJoins wraps
' the query from GetSQL_UnpackagedStock as a derived table joined to WMS_ProdWHBatchBin.
' BulkDespatch loads each order through GetSalesOrderDetail, checks its record lock, marks it
' despatched, sets the back-order flag in SetCreateBackOrderFlag, saves it with UpdateSalesOrder
' and caches the result. UnlockSalesOrder and BulkDespatch both resolve the sales-order lock type
' once into the shared field _lLockTypeID and reuse it after that. Errors go to
' chlHandler.Err_Handler and the method returns False, an empty string or an empty cls_SalesOrder.
Imports System.Text
Imports System.Reflection

Imports ICS_Enums

Imports ManageParameters
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector

Partial Public Class clsSalesOrder
    Implements AdvancedTextBox.iGetDetails

#Region " Private Declarations "

#End Region

    ''' <summary>
    ''' Moves an order to lNewWarehouseID only if it is still in lExpectedStatusID and
    ''' lOldWarehouseID. It reads the row first so it can warn the user, then repeats both
    ''' conditions in the UPDATE. A missing order returns False without a message.
    ''' </summary>
    Public Shared Function ChangeSalesOrderWarehouse(lSalesOrderID As Long, lOldWarehouseID As Long, lExpectedStatusID As Long, lNewWarehouseID As Long, typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSql As String = "SELECT OperationalStatusID, FinancialStatusID, WarehouseID FROM SalesOrder WHERE ID = " & lSalesOrderID
            Dim dtsSalesOrder As DataSet = typConnection.dbcConnector.GetDataSet(strSql)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSalesOrder)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Dim dtrSalesOrder As DataRow = dtsSalesOrder.Tables(0).Rows(0)
                    ' A mismatch in either status or warehouse means the order changed since the
                    ' caller last saw it, so the move is refused.
                    If dtrSalesOrder("OperationalStatusID") <> lExpectedStatusID Or dtrSalesOrder("WarehouseID") <> lOldWarehouseID Then
                        typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_10", MsgBoxStyle.Exclamation)
                        Return False
                    End If
                    ' Non-invoiceable orders need an explicit Yes from the user. Answering No
                    ' aborts before any update.
                    If dtrSalesOrder("FinancialStatusID") = eSalesOrdFinancialStatus.NonInvoiceable Then
                        If typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_11", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then
                            Return False
                        End If
                    End If
            End Select

            ' The WHERE clause repeats the expected status and old warehouse, so a change made by
            ' someone else between the SELECT and this UPDATE leaves the row untouched.
            strSql = "UPDATE SalesOrder SET WarehouseID = " & lNewWarehouseID & " WHERE ID = " & lSalesOrderID
            strSql &= " AND OperationalStatusID = " & lExpectedStatusID & " AND WarehouseID = " & lOldWarehouseID
            Return clsCommonFunctions.CompleteTransaction(typConnection, strSql)
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an INNER JOIN clause, not a full query. The caller must have WMS_ProdWHBatchBin in
    ''' scope. The join keeps only bin rows that match an unpackaged-stock row on product,
    ''' principal, warehouse, bin, batch and both dates, and that still have a non-zero quantity
    ''' left.
    ''' </summary>
    Public Shared Function GetSQL_PackageExtraJoins(lSalesOrderID As Long, lWarehouseID As Long, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = "INNER JOIN ( " & vbNewLine
            strSQL &= clsSalesOrder.GetSQL_UnpackagedStock(lSalesOrderID, lWarehouseID, typConnection)
            strSQL &= " ) AS JoinTable ON JoinTable.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
            strSQL &= " AND JoinTable.PrincipalID = WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
            strSQL &= " AND JoinTable.WarehouseID = WMS_ProdWHBatchBin.WarehouseID " & vbNewLine
            strSQL &= " AND JoinTable.BinLocationID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            strSQL &= " AND JoinTable.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
            ' A plain = is never true when both dates are NULL in SQL, so the explicit IS NULL
            ' pair lets undated batches match each other. The same pattern is used for MfgDate.
            strSQL &= " AND (JoinTable.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (JoinTable.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) "
            strSQL &= " AND (JoinTable.MfgDate = WMS_ProdWHBatchBin.MfgDate OR (JoinTable.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) "
            ' Rows whose shipped quantity is fully packaged work out to 0 and are dropped here.
            strSQL &= " AND JoinTable.Quantity <> 0 " & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds a SELECT of stock shipped on the order that is not yet in an undespatched package,
    ''' one row per batch-detail line. Quantity is SOHQtyShipped minus the summed package quantity
    ''' for the same product, batch, grade, dates and bin. For example, 10 shipped with 4 packed
    ''' gives 6, and with nothing packed the ISNULL gives 10.
    ''' </summary>
    Public Shared Function GetSQL_UnpackagedStock(lSalesOrderID As Long, lWarehouseID As Long, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= "  SalesOrderBatchDetail.SOHQtyShipped - ISNULL(PackLines.Quantity,0) AS Quantity " & vbNewLine
            strSQL &= ", WMS_ProdWHBatchBin.ProductID " & vbNewLine
            ' Warehouse and principal are written in as literal values, not read from the tables.
            ' The outer join therefore compares bin rows against the caller's warehouse and the
            ' constant -1.
            strSQL &= ", " & lWarehouseID & " AS WarehouseID " & vbNewLine
            strSQL &= ", " & -1 & " AS PrincipalID " & vbNewLine
            strSQL &= ", WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.GradeID " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.SerialBatch " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.UseByDate " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.MfgDate " & vbNewLine
            strSQL &= " FROM SalesOrderBatchDetail " & vbNewLine
            ' LEFT JOIN keeps batch-detail lines even when they have no linked bin row. The
            ' bin-side columns are then NULL.
            strSQL &= " LEFT JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = SalesOrderBatchDetail.ProdWHBatchBinID " & vbNewLine
            strSQL &= " LEFT JOIN ( " & vbNewLine
            strSQL &= "       SELECT SUM(WMS_PackageLine.Quantity) AS Quantity " & vbNewLine
            strSQL &= "           , WMS_PackageLine.ProductID " & vbNewLine
            strSQL &= "           , WMS_PackageLine.SerialBatch " & vbNewLine
            strSQL &= "           , WMS_PackageLine.GradeID " & vbNewLine
            strSQL &= "           , WMS_Package.BinLocationID " & vbNewLine
            strSQL &= "           , WMS_PackageLine.UseByDate " & vbNewLine
            strSQL &= "           , WMS_PackageLine.MfgDate " & vbNewLine
            strSQL &= "       FROM SalesOrderPackage " & vbNewLine
            ' Only packages with IsDespatched = 0 are subtracted. Stock in packages that have
            ' already gone out counts as unpackaged again.
            strSQL &= "       INNER JOIN WMS_Package ON (WMS_Package.ID = SalesOrderPackage.PackageID AND WMS_Package.IsDespatched=0) " & vbNewLine
            strSQL &= "       LEFT JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID " & vbNewLine
            strSQL &= "       WHERE SalesOrderID = " & lSalesOrderID & vbNewLine
            ' Grouping by bin, product, batch, grade and dates sums every package line of the
            ' order into one total per stock identity.
            strSQL &= "       GROUP BY WMS_Package.BinLocationID, WMS_PackageLine.ProductID, WMS_PackageLine.SerialBatch" & vbNewLine
            strSQL &= "       , WMS_PackageLine.GradeID, WMS_PackageLine.UseByDate, WMS_PackageLine.MfgDate " & vbNewLine
            strSQL &= "   ) AS PackLines ON PackLines.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
            strSQL &= "   AND PackLines.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
            strSQL &= "   AND PackLines.GradeID = WMS_ProdWHBatchBin.GradeID " & vbNewLine
            strSQL &= "   AND (PackLines.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (PackLines.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) "
            strSQL &= "   AND (PackLines.MfgDate = WMS_ProdWHBatchBin.MfgDate OR (PackLines.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) "
            ' A package with BinLocationID 0 matches the batch in any bin. The same packed
            ' quantity can then be subtracted from more than one bin row.
            strSQL &= "   AND (PackLines.BinLocationID = WMS_ProdWHBatchBin.BinLocationID OR PackLines.BinLocationID = 0) " & vbNewLine
            strSQL &= " WHERE SalesOrderBatchDetail.SalesOrderID = " & lSalesOrderID & vbNewLine
            ' Lines with nothing shipped, or a negative shipped quantity, are left out entirely.
            strSQL &= " AND SalesOrderBatchDetail.SOHQtyShipped > 0 " & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Inserts one SalesOrderPackage row per package, each flagged CreatedAfterDespatch = 1. The
    ''' function value is the result of the last ExecTransaction, and the loop stops at the first
    ''' failure. An empty list leaves the value at its Boolean default, False.
    ''' </summary>
    Public Shared Function SaveSalesOrderPackages(lSalesOrderID As Long, lstPackages As List(Of cls_WMS_Package), typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSql As String
            For intICounter As Integer = 0 To lstPackages.Count - 1
                strSql = "INSERT INTO SalesOrderPackage(SalesOrderID, PackageID, CreatedAfterDespatch)"
                strSql &= " VALUES(" & lSalesOrderID & ", " & lstPackages(intICounter).ID & ", " & 1 & ")"
                SaveSalesOrderPackages = typConnection.dbcConnector.ExecTransaction(strSql)
                If SaveSalesOrderPackages = False Then Exit For
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Looks up the sales-order lock type only while _lLockTypeID is still 0, then releases the
    ''' lock on the given order.
    ''' </summary>
    Public Shared Sub UnlockSalesOrder(lSalesOrderID As Long, typConnection As clsConnectionVars)
        Try
            If _lLockTypeID = 0 Then _lLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, eRecordLockType.SalesOrder)
            clsRecordLock.UnLockRecord(_lLockTypeID, lSalesOrderID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Shared Function UnAssignOrder(lSalesOrderID As Long, typConnection As clsConnectionVars) As Boolean
        Try
            ' Clears the assignee and stamps LastUpdated with the database server's clock, not the
            ' client's.
            Dim strSql As String = " UPDATE SalesOrder SET AssignedToID = 0, LastUpdated = GetDate() WHERE ID = " & lSalesOrderID
            Return typConnection.dbcConnector.ExecSQL(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the header through GetSalesOrder, then fills lines, packages and extra charges. An
    ''' exception at any point returns the empty cls_SalesOrder created first, not a half-filled
    ''' one.
    ''' </summary>
    Public Shared Function GetSalesOrderDetail(lSalesOrderID As Long, typConnection As clsConnectionVars) As cls_SalesOrder
        GetSalesOrderDetail = New cls_SalesOrder()
        Try
            Dim typSalesOrder As cls_SalesOrder = GetSalesOrder(lSalesOrderID, typConnection)
            With typSalesOrder
                .SalesOrderLines = clsSalesOrderLine.GetSalesOrderLines(.ID, typConnection)
                .PackageLines = clsSalesOrderPackage.GetSalesOrderPackage(.ID, typConnection)

                clsSalesOrderExtraCharge.GetSalesOrderExtraCharges(typSalesOrder, typConnection)
            End With

            GetSalesOrderDetail = typSalesOrder
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Finds orders sharing the OrderNo of lSalesOrderID, which means the order itself and any
    ''' other order with that number. It keeps those whose status NumField1 is at or below Picked
    ''' and builds the result with Populate_SalesOrder. Lines are loaded only when requested and an
    ''' order was actually found (ID &gt; 0).
    ''' </summary>
    Public Shared Function GetCurrentSalesOrder(lSalesOrderID As Long, typConnection As clsConnectionVars, Optional bGetLines As Boolean = False) As cls_SalesOrder

        GetCurrentSalesOrder = New cls_SalesOrder()
        Try
            Dim strSql As String = ""
            strSql &= " SELECT SO.* "
            strSql &= " FROM SalesOrder AS SO "
            strSql &= " INNER JOIN SalesOrder AS BO ON BO.OrderNo = SO.OrderNo AND BO.ID = " & lSalesOrderID
            strSql &= " LEFT JOIN Param ON Param.ID = SO.OperationalStatusID "
            ' This WHERE filter on the LEFT JOINed Param table also drops orders with no matching
            ' status row, because a NULL NumField1 never satisfies <=.
            strSql &= " WHERE Param.Numfield1 <= " & CInt(eSalesOrdPhysicalStatus.Picked)

            GetCurrentSalesOrder = Populate_SalesOrder(typConnection.dbcConnector.GetDataSet(strSql), typConnection)
            With GetCurrentSalesOrder
                If bGetLines And .ID > 0 Then
                    .SalesOrderLines = clsSalesOrderLine.GetSalesOrderLines(.ID, typConnection, False)
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs one of two stored procedures with the same four arguments. bNewBackOrder True creates a
    ''' new back order containing the line. False adds the line to the existing order lSalesOrderID.
    ''' </summary>
    Public Shared Function CreateBackOrderLine(lSalesOrderID As Long, lSalesOrderLineID As Long,
                                               lProductUOMID As Long, dOrderQuantity As Double, bNewBackOrder As Boolean,
                                               typConnection As clsConnectionVars) As Boolean
        CreateBackOrderLine = False

        Try
            Dim strSql As String
            If bNewBackOrder Then
                strSql = " EXEC [dbo].[SalesOrder_CreateBackOrder_WithLine] "
            Else
                strSql = " EXEC [dbo].[SalesOrder_AddLineToOrder] "
            End If
            strSql &= "  " & lSalesOrderID
            strSql &= ", " & lSalesOrderLineID
            strSql &= ", " & lProductUOMID
            ' Invariant culture always writes a point as the decimal separator. For example, 2.5
            ' stays "2.5", whereas a comma culture would give "2,5" and split it into two
            ' procedure arguments.
            strSql &= ", " & dOrderQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)

            CreateBackOrderLine = typConnection.dbcConnector.ExecSQL(strSql)
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Checks every order's lock before failing, so a single message lists all locked orders. Each
    ''' entry uses the dictionary value as the order's display text. Returns True only when no order
    ''' is locked.
    ''' </summary>
    Public Shared Function CheckSalesOrderLocks(dicSalesOrders As Dictionary(Of Long, String), typConnection As clsConnectionVars) As Boolean
        Try
            Dim sbdOrders As New System.Text.StringBuilder()
            Dim strCurrentUser As String = ""
            Dim lSalesOrderLockTypeID As Long
            ' Resolved on every call here, unlike the cached _lLockTypeID used by UnlockSalesOrder
            ' and BulkDespatch.
            lSalesOrderLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, eRecordLockType.SalesOrder)
            For Each lSalesOrderID As Long In dicSalesOrders.Keys
                If clsRecordLock.CheckLock(lSalesOrderLockTypeID, lSalesOrderID, False, typConnection, strCurrentUser) Then
                    sbdOrders.AppendLine(typConnection.chlHandler.GetMLMessage("stdLockedBy", {dicSalesOrders(lSalesOrderID), strCurrentUser}))
                End If
            Next
            If sbdOrders.Length > 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_14", vbOKOnly, {sbdOrders.ToString})
                Return False
            End If
            Return True
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when none of the given orders has a TotalAmount different from SubTotal +
    ''' TotalExtraCharges + Tax. Otherwise it shows the mismatching orders as OrderNo-BackOrderNo
    ''' and returns False. A query error also ends in False.
    ''' </summary>
    Public Shared Function CheckSalesOrderTotals(dicSalesOrders As Dictionary(Of Long, String), typConnection As clsConnectionVars) As Boolean
        Try
            Dim sbdOrders As New System.Text.StringBuilder()
            Dim strSql As String = ""
            Dim dtsOrders As DataSet
            Dim strInvalidOrders As String = ""

            strSql &= " Select OrderNo, BackOrderNo from SalesOrder " & vbNewLine
            strSql &= " WHERE ID in (" & String.Join(",", dicSalesOrders.Keys) & ") " & vbNewLine
            strSql &= " AND TotalAmount <> (SubTotal + TotalExtraCharges + Tax) "

            dtsOrders = typConnection.dbcConnector.GetDataSet(strSql)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsOrders)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim dtrOrder As DataRow
                    Dim intICount As Integer = 0
                    Dim intIMaxRows As Integer

                    ' Caps the message at 10 orders. For example, 15 bad rows give intIMaxRows 9,
                    ' so indexes 0 to 9 are shown, while 3 rows give 2, so all three are shown.
                    If dtsOrders.Tables(0).Rows.Count > 10 Then
                        intIMaxRows = 9
                    Else
                        intIMaxRows = dtsOrders.Tables(0).Rows.Count - 1
                    End If
                    For intICount = 0 To intIMaxRows
                        dtrOrder = dtsOrders.Tables(0).Rows(intICount)
                        strInvalidOrders &= vbNewLine
                        strInvalidOrders &= dtrOrder("OrderNo") & "-" & dtrOrder("BackOrderNo")
                    Next
                    typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_22", MsgBoxStyle.Exclamation, {strInvalidOrders})
                    Return False
                Case TrueFalseErrorType.True
                    Return True
            End Select
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Despatches each order that is PartPicked or Picked and unlocked. Each one is saved through
    ''' UpdateSalesOrder and stored in dicSalesOrderCache. Rejected orders are removed from
    ''' dicSalesOrders and explained in one combined message. The result is bUpdateOK while any
    ''' order remains, otherwise False.
    ''' </summary>
    Public Function BulkDespatch(dicSalesOrders As Dictionary(Of Long, String), bAllowNegative As Boolean, typConnection As clsConnectionVars,
                                 ByRef dicSalesOrderCache As Dictionary(Of Long, cls_SalesOrder)) As Boolean
        Try
            Dim sbdOrders As New System.Text.StringBuilder()
            Dim typSalesOrder As cls_SalesOrder
            Dim lstInvalidOrders As New List(Of Long)
            Dim bUpdateOK As Boolean = True
            Dim strCurrentUser As String = ""
            If _lLockTypeID = 0 Then _lLockTypeID = Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, eRecordLockType.SalesOrder).ToString)
            ' The cache is cleared first, so afterwards it holds only the orders despatched in
            ' this call.
            dicSalesOrderCache.Clear()

            For Each lKey As Long In dicSalesOrders.Keys
                typSalesOrder = clsSalesOrder.GetSalesOrderDetail(lKey, typConnection)
                ' The stored status ID is mapped back to its enum so each physical state can pick
                ' its own rejection message.
                Select Case clsParamVar.GetEnum(typConnection, "SALES_ORDER_PHYSICAL_STATUS", typSalesOrder.OperationalStatusID)
                    Case eSalesOrdPhysicalStatus.PartPicked, eSalesOrdPhysicalStatus.Picked
                        If clsRecordLock.CheckLock(_lLockTypeID, lKey, False, typConnection, strCurrentUser) Then
                            sbdOrders.AppendLine(typConnection.chlHandler.GetMLMessage("clsSalesOrder_21", {dicSalesOrders(lKey), strCurrentUser}))
                            lstInvalidOrders.Add(lKey)
                        Else
                            typSalesOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Despatched)
                            typSalesOrder.DespatchDate = Today
                            ' Must run before UpdateSalesOrder so the back-order flag is part of
                            ' the saved order.
                            SetCreateBackOrderFlag(typSalesOrder, typConnection)

                            bUpdateOK = UpdateSalesOrder(typSalesOrder, True, False, False, bAllowNegative, typConnection)
                            ' A failed save stops the loop. That order and every order after it
                            ' stay in dicSalesOrders without being checked.
                            If bUpdateOK = False Then Exit For

                            ' Re-reads LastUpdated after the save so the cached copy carries the
                            ' timestamp now on the row.
                            typSalesOrder.LastUpdated = GetSalesOrderLastUpdated(lKey, typConnection)
                            dicSalesOrderCache.Add(lKey, typSalesOrder)
                        End If
                    Case eSalesOrdPhysicalStatus.Despatched
                        sbdOrders.AppendLine(typConnection.chlHandler.GetMLMessage("clsSalesOrder_15", {dicSalesOrders(lKey)}))
                        lstInvalidOrders.Add(lKey)
                    Case eSalesOrdPhysicalStatus.Entered, eSalesOrdPhysicalStatus.PickJobGenerated
                        sbdOrders.AppendLine(typConnection.chlHandler.GetMLMessage("clsSalesOrder_16", {dicSalesOrders(lKey)}))
                        lstInvalidOrders.Add(lKey)
                    Case eSalesOrdPhysicalStatus.Invoiced
                        sbdOrders.AppendLine(typConnection.chlHandler.GetMLMessage("clsSalesOrder_17", {dicSalesOrders(lKey)}))
                        lstInvalidOrders.Add(lKey)
                    Case Else
                        sbdOrders.AppendLine(typConnection.chlHandler.GetMLMessage("clsSalesOrder_18", {dicSalesOrders(lKey)}))
                        lstInvalidOrders.Add(lKey)
                End Select
                ' Raised once per order processed, whatever the outcome, so a listener can track
                ' progress.
                RaiseEvent OrderUpdated(Me, New EventArgs())
            Next
            ' Removal waits until after the loop because changing a Dictionary while enumerating
            ' its Keys throws InvalidOperationException.
            For Each lKey As Long In lstInvalidOrders
                dicSalesOrders.Remove(lKey)
            Next
            If sbdOrders.Length > 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_19", MsgBoxStyle.Exclamation, {sbdOrders.ToString})
            End If
            If dicSalesOrders.Count > 0 Then
                Return bUpdateOK
            Else
                Return False
            End If
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets _CreateBackOrder only when at least one line has a non-zero BackOrderQty and the order
    ''' allows partial back orders. Credit notes are skipped. The flag is never reset to False here,
    ''' so an earlier True is kept.
    ''' </summary>
    Private Sub SetCreateBackOrderFlag(typSalesOrder As cls_SalesOrder, typConnection As clsConnectionVars)
        Dim bHasBackOrderItems As Boolean
        Try
            If typSalesOrder.IsCreditNote = YesNoType.Yes Then Exit Sub

            For Each typLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                If typLine.BackOrderQty <> 0 Then
                    bHasBackOrderItems = True
                    Exit For
                End If
            Next
            If bHasBackOrderItems And (typSalesOrder.AllowPartialBackorders = YesNoType.Yes) Then
                typSalesOrder._CreateBackOrder = True
            End If
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
