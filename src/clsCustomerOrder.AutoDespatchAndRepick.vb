' Allocates warehouse stock bins to customer orders and re-allocates orders whose bin reservations
' have come to exceed stock on hand. AutoDespatch loads an order with its lines and batch details,
' runs AutoPopulateBins on each line, and saves the order at the physical status only when every
' line is fully covered. The repick path runs StartProcessRepickQueue, then ProcessRepickQueue,
' then RePickOverReservedStock, which calls GetOverReservedRecords and then ProcessProdWHBatchBin
' for each over-reserved bin record; each affected order line is rebuilt inside its own database
' transaction. Two shared helpers read confirmation file types and duplicate-import exception
' flags from parameter and exception tables. Each method catches its errors and passes them to the
' connection's chlHandler, or to the Windows event log where that handler cannot be used.
Imports System.Data.SqlClient
Imports CommonLibrary
Imports DBConnector
Imports DBConnector.DBCommands
Imports ManageParameters
Imports System.IO

Partial Public Class clsCustomerOrder
    Implements AdvancedTextBox.iGetDetails

#Region "Auto Despatch"
    ''' <summary>
    ''' Returns the result of UpdateCustomerOrder only when no line is short of stock; otherwise,
    ''' and after a caught exception, it falls through and returns the default False without saving
    ''' anything.
    ''' </summary>
    Private Function AutoDespatch(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim typBatchDetail As cls_CustomerOrderBatchDetail = Nothing
            Dim typCustomerOrder As cls_CustomerOrder
            Dim typCustomerOrderLine As cls_CustomerOrderLine
            typCustomerOrder = Nothing
            typCustomerOrderLine = Nothing

            Dim dsLines As DataSet
            Dim dsBatchDetail As DataSet
            Dim iLine As Integer
            Dim dQtysNotAvailable As Decimal
            Dim dTotalQtysNotAvailable As Decimal
            Dim bExactDespatch As Boolean

            typCustomerOrder = GetCustomerOrder(lCustomerOrderID, typConnection, False)
            dsLines = clsCustomerOrderLine.GetCustomerLines(typCustomerOrder, typConnection, False)
            dsBatchDetail = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typCustomerOrder, typConnection)
            clsCustomerOrderExtraCharges.PopulateCustomerExtraCharges(clsCustomerOrderExtraCharges.GetCustomerExtraChargesDataset(typCustomerOrder, typConnection), typCustomerOrder, typConnection)
            ' Graded-stock-only orders make AutoPopulateBins pick an exact match on the order's
            ' GradeID.
            bExactDespatch = typCustomerOrder.GradedStockOnly = YesNoType.Yes

            ' The view wraps the same table as dsBatchDetail, so any rows that AutoPopulateBins
            ' writes into that table can be read back through it after each line is processed.
            Dim dvBatchDetail As New DataView(dsBatchDetail.Tables(0))

            ' QtyShipped is primed with QtyOrdered in the dataset before allocation, because
            ' AutoPopulateBins reads the amount to allocate from this column for each line.
            For Each row As DataRow In dsLines.Tables(0).Rows
                row("QtyShipped") = row("QtyOrdered")
            Next
            For iLine = 0 To dsLines.Tables(0).Rows.Count - 1
                typCustomerOrderLine = clsCustomerOrderLine.Populate_CustomerOrderLine(dsLines, typConnection, iLine)
                typCustomerOrderLine.QtyShipped = typCustomerOrderLine.QtyOrdered
                typCustomerOrder.CustomerOrderLines.Add(typCustomerOrderLine)
                ' The returned value is the quantity that could not be placed in bins. For
                ' example, ordering 10 with 7 available returns 3.
                dQtysNotAvailable = clsProductWarehouseBatchBin.AutoPopulateBins(dsLines, dsBatchDetail, iLine, CDec(dsLines.Tables(0)(iLine).Item("QtyShipped")), typCustomerOrder.WarehouseID, Today, _
                                                                                "CustomerOrderLineID", "QtyShipped", typCustomerOrder.PrincipalID, typConnection, False, False, typCustomerOrder.GradeID, bExactDespatch)
                ' When the principal allows pick slips without stock, the shortfall is covered by
                ' a short-stock bin line and then treated as zero, so the order can still be
                ' saved.
                If dQtysNotAvailable > Decimal.Zero And typCustomerOrder.Principal.AllowPickSlipWithoutStock = YesNoType.Yes Then
                    ' Allow pickslip without stock and create packing loctaioncode line.
                    clsProductWarehouseBatchBin.PopulateShortStockBinLine(dsLines, dsBatchDetail, iLine, dQtysNotAvailable, typCustomerOrder.WarehouseID, Today, _
                                                                                "CustomerOrderLineID", "QtyShipped", typCustomerOrder.PrincipalID, typConnection)
                    dQtysNotAvailable = Decimal.Zero
                End If
                ' Only a fully covered line has its batch details copied into the order object; a
                ' short line only adds its shortfall to the total, which blocks the save at the
                ' end.
                If dQtysNotAvailable = Decimal.Zero Then
                    ' Commits the table's pending row changes so their row states are reset before
                    ' the view is filtered for this line.
                    dvBatchDetail.Table.AcceptChanges()
                    dvBatchDetail.RowFilter = "CustomerOrderLineID = " & typCustomerOrder.CustomerOrderLines(iLine).ID
                    For iBatchDetail As Integer = 0 To dvBatchDetail.Count - 1
                        With typCustomerOrder.CustomerOrderLines(iLine)
                            typBatchDetail = clsCustomerOrderBatchDetail.Populate_CustomerOrderBatchDetail( _
                                dvBatchDetail, typConnection, iBatchDetail)
                            .BatchDetailLines.Add(typBatchDetail)
                            ' Each distinct non-zero PackageID is added to PackageLines once; the
                            ' Exists check stops duplicates when several batch details share a
                            ' package.
                            If typBatchDetail.PackageID > 0 Then
                                If Not typCustomerOrder.PackageLines.Exists(Function(typPackage As cls_CustomerOrderPackage) typPackage.PackageID = typBatchDetail.PackageID) Then
                                    typCustomerOrder.PackageLines.Add(New cls_CustomerOrderPackage)
                                    typCustomerOrder.PackageLines(typCustomerOrder.PackageLines.Count - 1).PackageID = typBatchDetail.PackageID
                                End If
                            End If
                        End With
                    Next
                End If
                dTotalQtysNotAvailable += dQtysNotAvailable
            Next
            ' The order is moved to the status whose NumField1 matches the
            ' CUSTOMER_ORDER_PHYSICAL_STATUS parameter, and is persisted only when every line was
            ' fully allocated.
            If dTotalQtysNotAvailable = Decimal.Zero Then
                typCustomerOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", _
                                                 ManageParameters.ReturnTypes.Description, ManageParameters.ReturnTypes.NumField1, False)
                Return UpdateCustomerOrder(typCustomerOrder, False, False, typConnection, False, False)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "System Option Conf File Types"

    ''' <summary>
    ''' Returns the IDs of Customer_Order_Confirmation_File_Type parameter rows whose FlagField1 is
    ''' not 1. No matching rows, or a query error, both give an empty list; a caught exception
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetConfirmationFileTypes(ByVal typConnection As clsConnectionVars) As List(Of Long)
        Try
            Dim strSQL As String = ""
            Dim ds As DataSet
            Dim lTypes As New List(Of Long)
            Dim iErr As TrueFalseErrorType
            typConnection.dbcConnector.ClearErrorException()

            strSQL = "SELECT * FROM PARAM WHERE PARAM = 'Customer_Order_Confirmation_File_Type' AND FlagField1 <> 1 "

            ds = typConnection.dbcConnector.GetDataSet(strSQL)
            iErr = typConnection.dbcConnector.DatasetIsEmpty(ds)

            ' Only the False result, meaning the dataset has rows, fills the list; the True
            ' (empty) and Error results both leave it empty.
            Select Case iErr
                Case TrueFalseErrorType.False
                    For Each row As DataRow In ds.Tables(0).Rows
                        lTypes.Add(CLng(row("ID")))
                    Next
                Case Else

            End Select
            Return lTypes
        Catch exErr As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
        End Try
    End Function


#End Region

#Region "System Option Conf File Types"

    ''' <summary>
    ''' Sets either ByRef flag to True when the order has an import exception of that type. It never
    ''' sets a flag to False, so the caller must initialise both flags first.
    ''' </summary>
    Public Shared Sub IsDuplicateImportExceptionType(ByVal typCustomerOrder As cls_CustomerOrder, ByRef bDuplicateImportRefernce As Boolean, ByRef bDuplicateImportCustomerReference As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            Dim strSQL As String = ""
            Dim ds As DataSet
            ' Both exception type IDs are looked up by their Param name; Val turns a non-numeric
            ' value into 0.
            Dim lExceptionType_DUPLICATE_REFERNCE_EXCEPTION As Long = CLng(Val(clsParamVar.GetValue(typConnection, "CUSTOMER_ORDER_IMPORT_EXCEPTION_TYPE", _
                                            ManageParameters.ReturnTypes.Param, "DUPLICATE_REFERNCE_EXCEPTION", ManageParameters.ReturnTypes.ID, False, False)))
            Dim lExceptionType_DUPLICATE_CUSTOMER_REFERENCE_EXCEPTION As Long = CLng(Val(clsParamVar.GetValue(typConnection, "CUSTOMER_ORDER_IMPORT_EXCEPTION_TYPE", _
                                            ManageParameters.ReturnTypes.Param, "DUPLICATE_CUSTOMER_REFERENCE_EXCEPTION", ManageParameters.ReturnTypes.ID, False, False)))
            Dim iErr As TrueFalseErrorType
            typConnection.dbcConnector.ClearErrorException()

            strSQL = "Select CustomerOrderID, CustomerOrderImportExceptionTypeID From [CustomerOrderImportExceptions] Where CustomerOrderID =  " & typCustomerOrder.ID

            ds = typConnection.dbcConnector.GetDataSet(strSQL)
            iErr = typConnection.dbcConnector.DatasetIsEmpty(ds)

            Select Case iErr
                Case TrueFalseErrorType.False
                    ' Each exception row is checked against both type IDs on its own, so one order
                    ' can set both flags.
                    For Each row As DataRow In ds.Tables(0).Rows
                        Dim lExceptionTypeID As Long = CLng(Val(row("CustomerOrderImportExceptionTypeID")))
                        If lExceptionTypeID = lExceptionType_DUPLICATE_REFERNCE_EXCEPTION Then
                            bDuplicateImportRefernce = True
                        End If
                        If lExceptionTypeID = lExceptionType_DUPLICATE_CUSTOMER_REFERENCE_EXCEPTION Then
                            bDuplicateImportCustomerReference = True
                        End If
                    Next
                Case Else

            End Select
        Catch exErr As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "RePick Functions"

    ''' <summary>
    ''' Runs the repick queue, then closes the database and disposes the connection, so the
    ''' connection cannot be used after this call.
    ''' </summary>
    Public Sub StartProcessRepickQueue(ByVal typConnection As clsConnectionVars)
        Try

            ProcessRepickQueue(typConnection)
            If typConnection.dbcConnector IsNot Nothing Then
                typConnection.dbcConnector.CloseDatabase()
                typConnection.Dispose()
            Else
                ' With no connector there is no error handler either, so the problem is written to
                ' the Application event log under the ICS source, which is created first if it is
                ' missing.
                If Not (EventLog.SourceExists("ICS", ".")) Then
                    EventLog.CreateEventSource(New EventSourceCreationData("ICS", "Application"))
                End If
                Dim evnLog As New EventLog("Application", ".", "ICS")
                evnLog.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod().Name & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf & " Connection was already disposed", EventLogEntryType.Error)
            End If

        Catch ex As Exception

            ' This fallback runs when the normal handler cannot be reached; the message records
            ' whether typConnection itself was Nothing.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                Dim strError As String = ""
                strError = System.Reflection.MethodBase.GetCurrentMethod.Name & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf & " Unable to use chlHandler, typConnection "
                If typConnection IsNot Nothing Then
                    strError = strError & " is not nothing "
                Else
                    strError = strError & " is nothing "
                End If
                strError = strError & ", error received is: " & vbCrLf & ex.ToString

                If Not (EventLog.SourceExists("ICS", ".")) Then
                    EventLog.CreateEventSource(New EventSourceCreationData("ICS", "Application"))
                End If
                Dim evnLog As New EventLog("Application", ".", "ICS")
                evnLog.WriteEntry(strError, EventLogEntryType.Error)
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End If
        End Try
        ' Raised outside the Try block, so listeners are told that processing is complete after
        ' both success and failure.
        RaiseEvent ProcessingComplete(Me, New EventArgs)
    End Sub
    ''' <summary>
    ''' Queue entries are handled in ID order. An entry is deleted only when its repick succeeds, so
    ''' failed entries stay in the queue for the next run.
    ''' </summary>
    Public Shared Sub ProcessRepickQueue(ByVal typConnection As clsConnectionVars)

        Try
            Dim strSQL As String = ""
            Dim ds As DataSet

            strSQL = "SELECT * FROM PDA_RepickQueue ORDER BY ID"
            ds = typConnection.dbcConnector.GetDataSet(strSQL)
            ' Only the Error result stops processing here.
            If typConnection.dbcConnector.DatasetIsEmpty(ds) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            End If


            For Each dr As DataRow In ds.Tables(0).Rows
                If RePickOverReservedStock(CLng(dr("CustomerOrderID")), typConnection) = True Then
                    typConnection.dbcConnector.ExecSQL("DELETE FROM PDA_RepickQueue WHERE ID = " & dr("ID"))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Returns False when the over-reservation query failed and True when nothing is over-reserved.
    ''' Otherwise it returns the result for the last bin record processed, stopping at the first one
    ''' that fails. The list holds WMS_ProdWHBatchBin IDs.
    ''' </summary>
    Public Shared Function RePickOverReservedStock(ByVal lAlteredCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim lInvoiceIDs As List(Of Long) = GetOverReservedRecords(lAlteredCustomerOrderID, typConnection)

            If lInvoiceIDs Is Nothing Then
                Return False
            End If
            If lInvoiceIDs.Count = 0 Then
                Return True
            End If

            Dim blnSucess As Boolean
            For Each lInvoiceID As Long In lInvoiceIDs
                blnSucess = ProcessProdWHBatchBin(lInvoiceID, typConnection)
                If Not blnSucess Then Exit For
            Next

            Return blnSucess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the distinct bin records used by this order's batch details whose ReservedQty is
    ''' greater than SOHQty; for example, reserved 12 against stock 10 is included. Returns Nothing
    ''' on a query error, an empty list when there are no matches, and after a caught exception
    ''' whatever had been gathered so far.
    ''' </summary>
    Private Shared Function GetOverReservedRecords(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As List(Of Long)
        Dim lInvoiceIDs As List(Of Long) = New List(Of Long)

        Try

            Dim strSQL As String = ""
            Dim ds As DataSet

            strSQL = "SELECT DISTINCT WMS_ProdWHBatchBin.ID FROM WMS_ProdWHBatchBin "
            strSQL &= " INNER JOIN CustomerOrderBatchDetail ON CustomerOrderBatchDetail.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID "
            strSQL &= " INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderBatchDetail.CustomerOrderID "
            strSQL &= " WHERE WMS_ProdWHBatchBin.ReservedQty > WMS_ProdWHBatchBin.SOHQty "
            strSQL &= " AND CustomerOrder.ID = " & lCustomerOrderID

            ds = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return Nothing
                Case TrueFalseErrorType.True
                    Return lInvoiceIDs
                Case Else
                    For Each dr As DataRow In ds.Tables(0).Rows

                        lInvoiceIDs.Add(CLng(dr("ID")))

                    Next
            End Select

            Return lInvoiceIDs
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lInvoiceIDs
    End Function

    ''' <summary>
    ''' Re-picks every physical-status order line that draws on this bin record, in delivery-date
    ''' order, so lines with earlier delivery dates are rebuilt first. Each line gets its own
    ''' transaction, and processing stops at the first failure.
    ''' </summary>
    Private Shared Function ProcessProdWHBatchBin(ByVal lProdWHBatchBinID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim strSQL As String = ""
            Dim blnTransactionSuccess As Boolean
            Dim ds As DataSet
            Dim typWMS_ProdWHBatchOrig As cls_WMS_ProdWHBatchBin = Nothing
            Dim dActualQtyAutoPopulated As Decimal

            strSQL = "SELECT CustomerOrderBatchDetail.CustomerOrderLineID AS ID, CustomerOrderBatchDetail.ID AS BatchID, CustomerOrderBatchDetail.CustomerOrderID, CustomerOrder.OrderDate "
            strSQL &= ", CustomerOrderLine.ProductID, CustomerOrder.PrincipalID, WMS_Principal.AllowPickSlipWithoutStock, " _
                    & " ProdAltUOM.ConversionQty AS UOMConvQty, CustomerOrderLine.QtyShipped"
            strSQL &= ", CustomerOrder.GradeID, CustomerOrder.GradedStockOnly "
            strSQL &= " FROM CustomerOrderBatchDetail "
            strSQL &= " INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderBatchDetail.CustomerOrderID "
            strSQL &= " INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID "
            strSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ID = CustomerOrderLine.ProductUOMID "
            strSQL &= " INNER JOIN WMS_Principal ON WMS_Principal.ID = CustomerOrder.PrincipalID "
            ' Only orders at the same physical status that AutoDespatch assigns are considered.
            strSQL &= " WHERE CustomerOrder.OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", _
                                            ManageParameters.ReturnTypes.Description, ManageParameters.ReturnTypes.NumField1, False)
            strSQL &= " AND CustomerOrderBatchDetail.ProdWHBatchBinID = " & lProdWHBatchBinID

            strSQL &= " ORDER BY CustomerOrder.DeliveryDate "

            ds = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    'nothing to update 
                    Return True
            End Select

            'Loop the Orderlines 
            For iOrderLineCount As Integer = 0 To ds.Tables(0).Rows.Count - 1
                ' The bin record is read again on every pass because the previous line's committed
                ' changes can lower its ReservedQty. For example, reserved 15 against stock 10
                ' continues; once that falls to 10 or less, the method returns True and later
                ' lines are left untouched.
                typWMS_ProdWHBatchOrig = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(lProdWHBatchBinID, typConnection)

                'If all qtys are un reserved for batchbin then Skip (already fixed)
                If New Decimal(typWMS_ProdWHBatchOrig.ReservedQty - typWMS_ProdWHBatchOrig.SOHQty) <= 0 Then Return True

                Dim row As DataRow = ds.Tables(0).Rows(iOrderLineCount)

                ' Loads all batch details of the order; dsUpdating is the dataset behind that view
                ' and acts as the batch-detail set passed to AutoPopulateBins.
                Dim dv As DataView = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(row("CustomerOrderID"), typConnection)
                Dim dsUpdating As DataSet = dv.Table.DataSet
                'Remove the records for the order line 
                dv.RowFilter = "CustomerOrderLineID = " & row("ID")
                ' The line's current bin allocation is cleared in memory only, so AutoPopulateBins
                ' reallocates from zero; the database is not changed until the transaction below.
                For Each dvRow As DataRowView In dv
                    dvRow("QtyShipped") = 0
                    dvRow("BinLocationCode") = ""
                    dvRow("BinLocationDesc") = ""
                    dvRow("BinLocationID") = 0
                    dvRow("ProdWHBatchBinID") = 0
                Next
                ' Rows with a zero QtyOrdered are detached by setting their CustomerOrderLineID to
                ' 0, so the filter reset below leaves them out of the rows inserted again.
                dv.RowFilter &= " AND QtyOrdered = 0 "
                For Each dvRow1 As DataRowView In dv
                    dvRow1("ProdWHBatchBinID") = 0
                    dvRow1("CustomerOrderLineID") = 0
                Next
                dv.RowFilter = "CustomerOrderLineID = " & row("ID")

                ' The query aliases CustomerOrderLineID as ID and includes QtyShipped, so ds can
                ' stand in for the lines dataset indexed by iOrderLineCount. The returned value is
                ' the quantity that could not be placed.
                dActualQtyAutoPopulated = clsProductWarehouseBatchBin.AutoPopulateBins(ds, dsUpdating, iOrderLineCount, _
                                                                                                CDec(row("QtyShipped")), typWMS_ProdWHBatchOrig.WarehouseID, Today, _
                                                                                                "CustomerOrderLineID", "QtyShipped", typWMS_ProdWHBatchOrig.PrincipalID, typConnection, _
                                                                                                False, False, CLng(row("GradeID")), row("GradedStockOnly") = YesNoType.Yes)
                ' As in AutoDespatch, a permitted shortfall is covered by a short-stock line and
                ' then counted as zero.
                If dActualQtyAutoPopulated > Decimal.Zero And row("AllowPickSlipWithoutStock") = YesNoType.Yes Then
                    ' Allow pickslip without stock and create packing loctaioncode line.
                    clsProductWarehouseBatchBin.PopulateShortStockBinLine(ds, dsUpdating, iOrderLineCount, dActualQtyAutoPopulated, typWMS_ProdWHBatchOrig.WarehouseID, Today, _
                                                                            "CustomerOrderLineID", "QtyShipped", typWMS_ProdWHBatchOrig.PrincipalID, typConnection)
                    dActualQtyAutoPopulated = Decimal.Zero
                End If
                ' The steps run in a fixed order: roll back commitments, delete the line's
                ' details, insert the rebuilt ones, adjust QtyShipped, reapply commitments, then
                ' commit. Each step runs only if the one before it succeeded. Commitments are
                ' reapplied after the new details are in place so that reservations reflect the
                ' new allocation.
                blnTransactionSuccess = typConnection.dbcConnector.BeginTransaction()
                If blnTransactionSuccess Then
                    'Roll Back commitments 
                    strSQL = clsCustomerOrderLine.GetSQL_RollbackCommitments(CLng(row("CustomerOrderID")), False, 0, typConnection, True, False, False)
                    blnTransactionSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
                If blnTransactionSuccess Then
                    'Delete the BatchDetails for the orderline 
                    strSQL = "DELETE FROM CustomerOrderBatchDetail WHERE CustomerOrderLineID = " & row("ID") & " AND CustomerOrderID = " & row("CustomerOrderID")
                    blnTransactionSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
                If blnTransactionSuccess Then
                    'Insert the BatchDetail Records. 
                    For iDetailLine As Integer = 0 To dv.Count - 1
                        dv(iDetailLine)("CustomerOrderID") = row("CustomerOrderID")
                        dv(iDetailLine)("CustomerOrderLineID") = row("ID")
                        ' SOH quantities convert order units into stock units through UOMConvQty;
                        ' for example, 3 shipped at a conversion of 12 gives 36.
                        dv(iDetailLine)("SOHQtyOrdered") = dv(iDetailLine)("QtyOrdered") * row("UOMConvQty")
                        dv(iDetailLine)("SOHQtyShipped") = dv(iDetailLine)("QtyShipped") * row("UOMConvQty")
                        strSQL = clsCustomerOrderBatchDetail.GetSQL_Insert_CustomerOrderBatchDetail(clsCustomerOrderBatchDetail.Populate_CustomerOrderBatchDetail(dv, typConnection, iDetailLine), typConnection)
                        blnTransactionSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                        If Not blnTransactionSuccess Then Exit For
                    Next

                End If

                ' Runs when a shortfall remains, setting the line's QtyShipped to the sum of its
                ' inserted batch details; for example, details of 4 and 3 give 7.
                If blnTransactionSuccess And dActualQtyAutoPopulated > Decimal.Zero Then
                    'Update Order Line QtyShipped after Auto Populate, is needed only when Short Stock Line is added. 
                    strSQL = " UPDATE CustomerOrderLine SET QtyShipped = Lines.QtyShipped"
                    strSQL &= " FROM CustomerOrderLine "
                    strSQL &= " INNER JOIN ("
                    strSQL &= "       SELECT SUM(QtyShipped) AS QtyShipped, CustomerOrderLineID "
                    strSQL &= "       FROM CustomerOrderBatchDetail "
                    strSQL &= "       WHERE CustomerOrderLineID = " & row("ID")
                    strSQL &= " ) AS Lines ON Lines.CustomerOrderLineID = CustomerOrderLine.ID "
                    strSQL &= " WHERE CustomerOrderLine.ID = " & row("ID")
                    blnTransactionSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
                If blnTransactionSuccess Then
                    'ReApply Commitments 
                    strSQL = clsCustomerOrderLine.GetSQL_ReApplyCommittments(CLng(row("CustomerOrderID")), typConnection, False, False, 0, False)
                    blnTransactionSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
                If blnTransactionSuccess Then
                    blnTransactionSuccess = typConnection.dbcConnector.CommitTransaction()
                End If
                ' Any failed step rolls back the whole transaction for this line and ends the
                ' loop, so later lines are not processed.
                If Not blnTransactionSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit For   'Exit for if transaction fails.
                End If

            Next
            ' Reports the outcome of the last line processed.
            Return blnTransactionSuccess

        Catch ex As Exception
            ' Rolls back any transaction still open when an exception interrupts the steps above.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try


    End Function

#End Region

End Class
