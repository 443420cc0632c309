' Assigns cycle-count categories to warehouse product rows by running a stored procedure once per
' matching row, and reports progress through events. The overload without a warehouse loads each
' warehouse flagged for cycle counting and calls the per-warehouse overload for it. That overload
' selects active rows whose product has CycleCountCategoryID 0 and raises
' NumberOfProductsToProcess with their count. It then raises ProductProcessed after each
' successful call and FinishedProcessing at the end. Abort sets a flag that both loops check
' between steps, and errors go to typConnection.chlHandler rather than being thrown.
Imports DBConnector

Public Class clsCycleCountCategoryUpdate
    ''' <summary>
    ''' Set by Abort and read only between rows and between warehouses, so it never interrupts a
    ''' statement already sent. Handlers of these events can call Abort, because RaiseEvent runs
    ''' them synchronously on the processing thread.
    ''' </summary>
    Private _bAbort As Boolean
    Public Event NumberOfProductsToProcess(sender As Object, e As CycleCountCategoryArgs)
    Public Class CycleCountCategoryArgs
        Inherits EventArgs
        Public ReadOnly Property NumRecords() As Integer
            Get
                Return _iNumRecords
            End Get
        End Property
        Private _iNumRecords As Integer
        Sub New(iNumRecords As Integer)
            _iNumRecords = iNumRecords
        End Sub
    End Class
    Public Event ProductProcessed(sender As Object, e As EventArgs)
    Public Event FinishedProcessing(sender As Object, e As EventArgs)

    Public Sub Abort()
        _bAbort = True
    End Sub

    Public Sub UpdateWarehouseCategories(typConnection As clsConnectionVars)
        Try
            Dim dsWarehouses As DataSet = typConnection.dbcConnector.GetDataSet("SELECT ID FROM WMS_Warehouse WHERE UseCycleCounting = " & YesNoType.Yes)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsWarehouses)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim warehouseRow As DataRow
                    For Each warehouseRow In dsWarehouses.Tables(0).Rows
                        Me.UpdateWarehouseCategories(warehouseRow("ID"), typConnection)
                        ' The inner call clears the flag only on entry, so an Abort made during
                        ' one warehouse is still set here and stops the remaining warehouses.
                        If _bAbort Then Exit For
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub UpdateWarehouseCategories(lWarehouseID As Long, typConnection As clsConnectionVars)
        Try
            Dim strSQL As New System.Text.StringBuilder
            Dim dsProduct As DataSet

            _bAbort = False

            strSQL.Append("SELECT WMS_ProdWH.ID AS ProdWHID ")
            strSQL.AppendLine("FROM WMS_ProdWH")
            strSQL.AppendLine("INNER JOIN WMS_Principal ON WMS_Principal.ID = WMS_ProdWH.PrincipalID")
            strSQL.AppendLine("LEFT JOIN Product ON Product.ID = WMS_ProdWH.ProductID")
            strSQL.AppendLine("WHERE WMS_ProdWH.WarehouseID = " & lWarehouseID)
            ' Although Product is LEFT JOINed, this test drops rows with no matching Product,
            ' since a NULL category never equals 0.
            strSQL.AppendLine("AND Product.CycleCountCategoryID = 0")
            strSQL.AppendLine("AND WMS_ProdWH.Active = 1")
            strSQL.AppendLine("AND WMS_Principal.UseCycleCounting = 1")
            dsProduct = typConnection.dbcConnector.GetDataSet(strSQL.ToString)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsProduct)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' A query error returns without raising FinishedProcessing, while an empty
                    ' result raises no count event and falls through.
                    Return
                Case TrueFalseErrorType.False
                    RaiseEvent NumberOfProductsToProcess(Me, New CycleCountCategoryArgs(dsProduct.Tables(0).Rows.Count))
            End Select

            ' A handler of NumberOfProductsToProcess may call Abort, and then no procedure runs
            ' and only FinishedProcessing is raised.
            If _bAbort Then
                RaiseEvent FinishedProcessing(Me, New EventArgs)
                Return
            End If

            Dim productRow As DataRow
            For Each productRow In dsProduct.Tables(0).Rows
                strSQL.Clear()
                strSQL.AppendLine("EXEC dbo.UpdateProdWHCycleCountCategoryCustOrd " & productRow("ProdWHID"))
                If typConnection.dbcConnector.ExecSQL(strSQL.ToString) Then
                    ' The flag is checked after the call succeeds, so when an abort is seen, the
                    ' row just updated is not reported by ProductProcessed.
                    If _bAbort Then Exit For
                    RaiseEvent ProductProcessed(Me, New EventArgs)
                Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit For
                End If
            Next

            ' Reached after a full pass, an abort or a failed call, but an exception skips it.
            RaiseEvent FinishedProcessing(Me, New EventArgs)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
