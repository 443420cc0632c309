' Reads and writes WMS_StockRevaluation rows, each holding a product's previous and new cost price
' for one warehouse, along with stock on hand, a purchase order and who updated it and when. Reads
' flow from GetSQL_WMS_StockRevaluation through the connector's GetDataSet into
' Populate_WMS_StockRevaluationList. Writes build SQL text with the GetSQL_ helpers and run it
' through ExecTransaction. UpdateWMS_StockRevaluation manages its own transaction unless the
' caller says one is already open. InsertStockRevaluationForAllWarehouses copies one template
' record to every active warehouse where the product has non-zero stock. The NeedsDistribution
' value comes only from an optional left join to WMS_StockDistribution, and it is mapped only when
' that column is present.
Option Strict Off
Imports CentralHandlerLibrary
Imports DBConnector
Public Class clsWMS_StockRevaluation

#Region " Public Methods "

    ''' <summary>
    ''' Follows the same three-way DatasetIsEmpty check as the other list builders: Error is
    ''' reported, False maps the rows, and any other value returns an empty list. Only the first
    ''' table is read.
    ''' </summary>
    Public Shared Function Populate_WMS_StockRevaluationList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As System.Collections.Generic.List(Of cls_WMS_StockRevaluation)

        Dim arlList As New System.Collections.Generic.List(Of cls_WMS_StockRevaluation)

        Try
            Dim eErrorType As TrueFalseErrorType
            eErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eErrorType <> TrueFalseErrorType.Error Then
                If eErrorType = TrueFalseErrorType.False Then
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typWMS_StockRevaluation As New cls_WMS_StockRevaluation
                        typWMS_StockRevaluation.ID = drwRow("ID")
                        typWMS_StockRevaluation.ProductID = drwRow("ProductID")
                        typWMS_StockRevaluation.PrevCostPrice = drwRow("PrevCostPrice")
                        typWMS_StockRevaluation.UpdatedBy = drwRow("UpdatedBy")
                        ' UpdatedDate is the only column checked for DBNull. When it is null, the
                        ' field keeps whatever default the class gives it, while a null in any
                        ' other column throws and ends the loop.
                        If Not IsDBNull(drwRow("UpdatedDate")) Then typWMS_StockRevaluation.UpdatedDate = drwRow("UpdatedDate")
                        typWMS_StockRevaluation.WarehouseID = drwRow("WarehouseID")
                        typWMS_StockRevaluation.SOHQty = drwRow("SOHQty")
                        typWMS_StockRevaluation.NewCostPrice = drwRow("NewCostPrice")
                        typWMS_StockRevaluation.PurchaseOrderID = drwRow("PurchaseOrderID")
                        If dtsDataset.Tables(0).Columns.Contains("NeedsDistribution") Then    ' PL-47 06-03-2018 Showing WMS_StockDistribution record 
                            ' The column exists only when the query was built with
                            ' bIncludeNeedsDistribution. The joined CASE yields Yes when no
                            ' distribution row exists, so those revaluations map to True.
                            typWMS_StockRevaluation._NeedsDistribution = If(drwRow("NeedsDistribution") = YesNoType.Yes, True, False)
                        End If
                        arlList.Add(typWMS_StockRevaluation)
                        drwRow = Nothing
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return arlList

    End Function

    ''' <summary>
    ''' With bWithinTxn False, the method begins a transaction, executes the update, commits, and on
    ''' any failure rolls back and reports. With True it only executes and returns that result,
    ''' leaving commit or rollback to whoever opened the transaction. Pass True when this update
    ''' must succeed or fail together with other statements.
    ''' </summary>
    Public Shared Function UpdateWMS_StockRevaluation(ByVal typWMS_StockRevaluation As cls_WMS_StockRevaluation, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        UpdateWMS_StockRevaluation = False

        Try
            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            Dim sSQL As String = ""
            sSQL = GetSQL_Update_WMS_StockRevaluation(typWMS_StockRevaluation, typConnection)
            UpdateWMS_StockRevaluation = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bWithinTxn Then
                If UpdateWMS_StockRevaluation Then
                    ' The commit result replaces the execute result, so a failed commit also leads
                    ' to the rollback and report below.
                    UpdateWMS_StockRevaluation = typConnection.dbcConnector.CommitTransaction
                End If
                If Not UpdateWMS_StockRevaluation Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            ' Inside an outer transaction the rollback is left to the caller, who receives False.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Unlike the update, this method neither begins nor commits a transaction. On failure the
    ''' connector's stored error is reported and then cleared from the connector.
    ''' </summary>
    Public Shared Function InsertWMS_StockRevaluation(ByVal typWMS_StockRevaluation As cls_WMS_StockRevaluation, ByVal typConnection As clsConnectionVars) As Boolean

        InsertWMS_StockRevaluation = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_WMS_StockRevaluation(typWMS_StockRevaluation, typConnection)
            InsertWMS_StockRevaluation = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertWMS_StockRevaluation Then
                InsertWMS_StockRevaluation = True
            End If
            If Not InsertWMS_StockRevaluation Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Uses INSERT ... SELECT, so one statement writes a row for each WMS_ProdWH entry that is
    ''' active, belongs to the product and has SOHQty other than 0 (negative quantities count).
    ''' WarehouseID and SOHQty come from that entry, while the other columns are copied from
    ''' typBaseCopy, whose own WarehouseID and SOHQty are ignored. For a product at three active
    ''' warehouses, two with stock and one at zero, two rows are inserted.
    ''' </summary>
    Public Shared Function InsertStockRevaluationForAllWarehouses(ByVal typBaseCopy As cls_WMS_StockRevaluation, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String
            With typBaseCopy
                sSQL = " INSERT INTO [WMS_StockRevaluation] "
                sSQL &= " ( "
                sSQL &= "  [ProductID] "
                sSQL &= ", [PrevCostPrice] "
                sSQL &= ", [UpdatedBy] "
                sSQL &= ", [UpdatedDate] "
                sSQL &= ", [NewCostPrice] "
                sSQL &= ", [WarehouseID] "
                sSQL &= ", [SOHQty] "
                sSQL &= ", [PurchaseOrderID] "
                sSQL &= " ) "
                sSQL &= " SELECT "
                sSQL &= "  " & .ProductID & ", "
                sSQL &= .PrevCostPrice & ", "
                sSQL &= .UpdatedBy
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UpdatedDate)
                sSQL &= ", " & .NewCostPrice
                sSQL &= ", " & "WMS_ProdWH.WarehouseID "
                sSQL &= ", " & "WMS_ProdWH.SOHQty "
                sSQL &= ", " & .PurchaseOrderID
                sSQL &= " FROM WMS_ProdWH"
                ' YesNoType.Yes is concatenated as its numeric value, so Active is compared with a
                ' number.
                sSQL &= " WHERE " & "Active = " & YesNoType.Yes
                sSQL &= " AND " & "ProductID = " & typBaseCopy.ProductID
                sSQL &= " AND " & "SOHQty <> 0 "
            End With
            ' The result of the single ExecTransaction is returned as it is. Whether a statement
            ' that inserts no rows counts as success is decided by ExecTransaction.
            Return typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region " Statements "

    ''' <summary>
    ''' Places WarehouseID and SOHQty before NewCostPrice, unlike the fan-out insert, but each
    ''' VALUES entry still lines up with its own column list. ID is not listed, and UpdatedDate is
    ''' formatted through Date2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_StockRevaluation(ByVal typWMS_StockRevaluation As cls_WMS_StockRevaluation, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typWMS_StockRevaluation
                sSQL = " INSERT INTO [WMS_StockRevaluation] "
                sSQL &= " ( "
                sSQL &= "  [ProductID] "
                sSQL &= ", [PrevCostPrice] "
                sSQL &= ", [UpdatedBy] "
                sSQL &= ", [UpdatedDate] "
                sSQL &= ", [WarehouseID] "
                sSQL &= ", [SOHQty] "
                sSQL &= ", [NewCostPrice] "
                sSQL &= ", [PurchaseOrderID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ProductID
                sSQL &= ", " & .PrevCostPrice
                sSQL &= ", " & .UpdatedBy
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UpdatedDate)
                sSQL &= "," & .WarehouseID
                sSQL &= ", " & .SOHQty
                sSQL &= ", " & .NewCostPrice
                sSQL &= ", " & .PurchaseOrderID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' Uses the same fallback as the other builders: the text becomes an EXEC of
            ' LogCriticalError with the method name.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Overwrites every column from the object, including ProductID and the update fields. Any
    ''' field the caller did not load is written with its default value.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_StockRevaluation(ByVal typWMS_StockRevaluation As cls_WMS_StockRevaluation, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typWMS_StockRevaluation
                sSQL = " UPDATE [WMS_StockRevaluation] "
                sSQL &= " SET "
                sSQL &= " [ProductID] = " & .ProductID
                sSQL &= ", [PrevCostPrice] = " & .PrevCostPrice
                sSQL &= ", [UpdatedBy] = " & .UpdatedBy
                sSQL &= ", [UpdatedDate] = " & typConnection.dbcConnector.Date2SQL(.UpdatedDate)
                sSQL &= ", [WarehouseID] = " & .WarehouseID
                sSQL &= ", [SOHQty] = " & .SOHQty
                sSQL &= ", [NewCostPrice] = " & .NewCostPrice
                sSQL &= ", [PurchaseOrderID] = " & .PurchaseOrderID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Removes only the row with the object's ID. A new object with ID 0 targets [ID] = 0.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_StockRevaluation(ByVal typWMS_StockRevaluation As cls_WMS_StockRevaluation, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [WMS_StockRevaluation] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typWMS_StockRevaluation.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Every column is qualified with the table name because the optional join brings in
    ''' WMS_StockDistribution, which also has an ID column.
    ''' </summary>
    Public Shared Function GetSQL_WMS_StockRevaluation(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal bIncludeNeedsDistribution As Boolean = False) As String

        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [WMS_StockRevaluation].[ID] "
            sSQL &= ", [WMS_StockRevaluation].[ProductID] "
            sSQL &= ", [WMS_StockRevaluation].[PrevCostPrice] "
            sSQL &= ", [WMS_StockRevaluation].[UpdatedBy] "
            sSQL &= ", [WMS_StockRevaluation].[UpdatedDate] "
            sSQL &= ", [WMS_StockRevaluation].[WarehouseID] "
            sSQL &= ", [WMS_StockRevaluation].[SOHQty] "
            sSQL &= ", [WMS_StockRevaluation].[NewCostPrice] "
            sSQL &= ", [WMS_StockRevaluation].[PurchaseOrderID] "

            If bIncludeNeedsDistribution Then   ' PL-47 06-03-2018 Showing WMS_StockDistribution record 
                ' The enum is concatenated as its number, so both branches of the CASE give a
                ' numeric value that Populate compares with YesNoType.Yes.
                sSQL &= ", CASE WHEN WMS_StockDistribution.ID IS NULL THEN " & YesNoType.Yes & " ELSE WMS_StockDistribution.NeedsRedistributionFlag END AS NeedsDistribution "
            End If

            sSQL &= " FROM [WMS_StockRevaluation] "

            ' The left join keeps revaluations that have no distribution row, matching only on the
            ' StockRevaluation document type and this revaluation's ID. With no match,
            ' WMS_StockDistribution.ID is null and the CASE above reports Yes.
            If bIncludeNeedsDistribution Then
                sSQL &= " LEFT JOIN WMS_StockDistribution ON WMS_StockDistribution.DocumentType = " & eStockDistributionType.StockRevaluation
                sSQL &= " AND WMS_StockDistribution.DocumentID = WMS_StockRevaluation.ID "
            End If

            ' sCondition comes after the optional join. With the join on, a condition on ID must
            ' name the table, e.g. " WHERE [WMS_StockRevaluation].[ID] = 7".
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Passes " WHERE [ID] = n" to the string overload. The unqualified [ID] stays unambiguous
    ''' because that overload never adds the join.
    ''' </summary>
    Public Shared Function GetWMS_StockRevaluation(ByVal lWMS_StockRevaluationID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_StockRevaluation

        Dim typWMS_StockRevaluation As New cls_WMS_StockRevaluation

        Try
            typWMS_StockRevaluation = GetWMS_StockRevaluation(" WHERE [ID] = " & lWMS_StockRevaluationID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_StockRevaluation

    End Function

    ''' <summary>
    ''' Always builds the query without the join, so _NeedsDistribution keeps its default. Returns
    ''' the first row, or a new object when nothing matches.
    ''' </summary>
    Public Shared Function GetWMS_StockRevaluation(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_StockRevaluation

        Try
            Dim sSQL As String = GetSQL_WMS_StockRevaluation(typConnection, sSearchClause, False)
            Dim arlReturnList As System.Collections.Generic.List(Of cls_WMS_StockRevaluation) = Populate_WMS_StockRevaluationList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If arlReturnList.Count > 0 Then Return arlReturnList(0)
            Return New cls_WMS_StockRevaluation

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' The only reader that can request the join. Callers that set bIncludeNeedsDistribution must
    ''' qualify column names in sSearchClause.
    ''' </summary>
    Public Shared Function GetWMS_StockRevaluationList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bIncludeNeedsDistribution As Boolean = False) As System.Collections.Generic.List(Of cls_WMS_StockRevaluation)

        Dim arlList As New System.Collections.Generic.List(Of cls_WMS_StockRevaluation)

        Try
            Dim sSQL As String = GetSQL_WMS_StockRevaluation(typConnection, sSearchClause, bIncludeNeedsDistribution)
            arlList = Populate_WMS_StockRevaluationList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return arlList

    End Function

#End Region

End Class
