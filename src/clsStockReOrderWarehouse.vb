' Maps rows of the StockReOrderWarehouse table to cls_StockReOrderWarehouse objects and builds the
' SQL text used to read, insert, update and delete them. A read goes from a search clause through
' GetSQL_StockReOrderWarehouse to the connector's GetDataSet, and then to
' Populate_StockReOrderWarehouseList, which turns the first result table into a list.
' SaveStockReOrderWarehouses replaces a re-order's warehouse links: it deletes every stored row
' for the re-order's ID and then inserts one row per entry in its Warehouses collection. Failures
' go to the connection's chlHandler.Err_Handler and are not rethrown.
Option Strict Off
Imports CentralHandlerLibrary
Imports DBConnector
Public Class clsStockReOrderWarehouse

#Region " Public Methods "

    ''' <summary>
    ''' DatasetIsEmpty gives a three-way result. Error reports the connector's stored exception.
    ''' False means there are rows, and they are copied. Any other value leaves the list empty and
    ''' reports nothing.
    ''' </summary>
    Public Shared Function Populate_StockReOrderWarehouseList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As System.Collections.Generic.List(Of cls_StockReOrderWarehouse)

        Dim arlList As New System.Collections.Generic.List(Of cls_StockReOrderWarehouse)

        Try
            Dim eErrorType As TrueFalseErrorType
            eErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eErrorType <> TrueFalseErrorType.Error Then
                If eErrorType = TrueFalseErrorType.False Then
                    ' Only the first table is read. Columns ID, StockReOrderID and WarehouseID
                    ' must hold non-null values, because a DBNull cannot be converted to a Long.
                    ' Such a row drops into the Catch, and the method then returns the rows built
                    ' before it.
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typStockReOrderWarehouse As New cls_StockReOrderWarehouse
                        typStockReOrderWarehouse.ID = drwRow("ID")
                        typStockReOrderWarehouse.StockReOrderID = drwRow("StockReOrderID")
                        typStockReOrderWarehouse.WarehouseID = drwRow("WarehouseID")
                        arlList.Add(typStockReOrderWarehouse)
                        ' Clearing the loop variable does not affect the enumeration, because the
                        ' next iteration assigns it again.
                        drwRow = Nothing
                    Next
                End If
            Else
                ' In the error case the connector's last exception is passed to the handler, and
                ' an empty list is returned.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return arlList

    End Function

    ''' <summary>
    ''' Returns False as soon as the DELETE or any INSERT fails, and no later warehouses are
    ''' written. With an empty Warehouses collection the re-order ends with no rows, and the result
    ''' is the DELETE's result. The method does not begin, commit or roll back a transaction itself.
    ''' </summary>
    Public Shared Function SaveStockReOrderWarehouses(ByVal typStockReOrder As cls_StockReOrder, ByVal typConnection As clsConnectionVars) As Boolean

        ' The function-name variable holds the running result, so each early Exit returns the
        ' False from the call that failed.
        SaveStockReOrderWarehouses = False

        Try
            Dim sSQL As String = ""
            ' Deleting first means the stored links are rebuilt from the in-memory list. For
            ' example, re-order 12 with warehouses 3 and 5 ends with exactly two rows for 12 when
            ' every statement succeeds, whatever was stored before.
            sSQL = "DELETE FROM StockReOrderWarehouse WHERE StockReOrderID = " & typStockReOrder.ID
            SaveStockReOrderWarehouses = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not SaveStockReOrderWarehouses Then
                Exit Function
            End If

            For Each typStockReOrderWarehouse As cls_StockReOrderWarehouse In typStockReOrder.Warehouses
                ' The parent's ID is written onto each child before its INSERT is built. Children
                ' made with only a WarehouseID, through the one-argument constructor, therefore
                ' get the right StockReOrderID.
                typStockReOrderWarehouse.StockReOrderID = typStockReOrder.ID
                sSQL = GetSQL_Insert_StockReOrderWarehouse(typStockReOrderWarehouse, typConnection)
                SaveStockReOrderWarehouses = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not SaveStockReOrderWarehouses Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region " Statements "

    ''' <summary>
    ''' The INSERT lists only StockReOrderID and WarehouseID, so ID is left to the database. For
    ''' StockReOrderID 12 and WarehouseID 5 the VALUES part reads ( 12, 5 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_StockReOrderWarehouse(ByVal typStockReOrderWarehouse As cls_StockReOrderWarehouse, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typStockReOrderWarehouse
                sSQL = " INSERT INTO [StockReOrderWarehouse] "
                sSQL &= " ( "
                sSQL &= "  [StockReOrderID] "
                sSQL &= ", [WarehouseID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .StockReOrderID
                sSQL &= ", " & .WarehouseID
                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' On failure the returned text becomes an EXEC of LogCriticalError with the method
            ' name. A caller that runs the result then executes that procedure instead of a
            ' partial statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Rewrites both foreign keys of the row with the object's ID. For an object whose ID is still
    ''' 0, the WHERE clause reads [ID] = 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_StockReOrderWarehouse(ByVal typStockReOrderWarehouse As cls_StockReOrderWarehouse, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typStockReOrderWarehouse
                sSQL = " UPDATE [StockReOrderWarehouse] "
                sSQL &= " SET "
                sSQL &= " [StockReOrderID] = " & .StockReOrderID
                sSQL &= ", [WarehouseID] = " & .WarehouseID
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
    ''' Removes only the row that matches the object's own ID. SaveStockReOrderWarehouses, by
    ''' contrast, deletes every row for a StockReOrderID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockReOrderWarehouse(ByVal typStockReOrderWarehouse As cls_StockReOrderWarehouse, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [StockReOrderWarehouse] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typStockReOrderWarehouse.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended as given after the FROM clause, so it must bring its own keyword and
    ''' a leading space, e.g. " WHERE [ID] = 7". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_StockReOrderWarehouse(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [StockReOrderID] "
            sSQL &= ", [WarehouseID] "
            sSQL &= " FROM [StockReOrderWarehouse] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and hands it to the string overload. With ID 7 the query ends
    ''' in FROM [StockReOrderWarehouse]  WHERE [ID] = 7.
    ''' </summary>
    Public Shared Function GetStockReOrderWarehouse(ByVal lStockReOrderWarehouseID As Long, ByVal typConnection As clsConnectionVars) As cls_StockReOrderWarehouse

        Dim typStockReOrderWarehouse As New cls_StockReOrderWarehouse

        Try
            typStockReOrderWarehouse = GetStockReOrderWarehouse(" WHERE [ID] = " & lStockReOrderWarehouseID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typStockReOrderWarehouse

    End Function

    ''' <summary>
    ''' Returns the first matching row, or a new object with ID 0 when nothing matches. No ORDER BY
    ''' is added, so which row comes first among several matches depends on the database.
    ''' </summary>
    Public Shared Function GetStockReOrderWarehouse(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_StockReOrderWarehouse

        Try
            Dim sSQL As String = GetSQL_StockReOrderWarehouse(typConnection, sSearchClause)
            Dim arlReturnList As System.Collections.Generic.List(Of cls_StockReOrderWarehouse) = Populate_StockReOrderWarehouseList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If arlReturnList.Count > 0 Then Return arlReturnList(0)
            Return New cls_StockReOrderWarehouse
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Follows the same query path as the single-row lookup but keeps every row. If the mapping
    ''' fails, the list holds the rows read before the failing one.
    ''' </summary>
    Public Shared Function GetStockReOrderWarehouseList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As System.Collections.Generic.List(Of cls_StockReOrderWarehouse)

        Dim arlList As New System.Collections.Generic.List(Of cls_StockReOrderWarehouse)

        Try
            Dim sSQL As String = GetSQL_StockReOrderWarehouse(typConnection, sSearchClause)
            arlList = Populate_StockReOrderWarehouseList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return arlList

    End Function

#End Region

End Class
