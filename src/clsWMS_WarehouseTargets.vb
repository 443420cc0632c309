' Reads, inserts, updates and bulk-replaces monthly target rows for warehouses, each row held in a
' cls_WMS_WarehouseTargets with one field per column. Every write builds its SQL text with a
' GetSQL_ function and hands it to the shared connector on typConnection; reads build a SELECT,
' fetch a DataView and map it through Populate_WMS_WarehouseTargetsList. Insert and Update wrap
' one statement in their own begin, commit or rollback, whereas SaveWarehouseTargets issues a
' delete plus one insert per target through ExecTransaction and leaves the transaction to its
' caller. Failures are reported through chlHandler.Err_Handler rather than thrown, so callers see
' only a False, empty or default result.
Imports System.Data.SqlClient
Imports DBConnector
Imports CentralHandlerLibrary

''' <summary>
''' One row of WMS_WarehouseTargets; the field names match the column names used in every SELECT,
''' INSERT and UPDATE built below.
''' </summary>
Public Class cls_WMS_WarehouseTargets
    Public ID As Long
    Public WarehouseID As Long
    Public TargetMonth As Integer
    Public AvgPerSale As Double
    Public ItemsPerTxn As Double
    Public StoreTarget As Double
End Class

Public Class clsWarehouseTargets

    ''' <summary>
    ''' Maps each row of the view, in view order, into a new target object, reading columns by name
    ''' with CLng, CInt and CDbl. A null view or table is reported using the connector's last stored
    ''' error and yields an empty list. A conversion failure part way through, such as a DBNull in a
    ''' column, is caught and reported, and the rows converted before it stay in the returned list.
    ''' </summary>
    Public Shared Function Populate_WMS_WarehouseTargetsList(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_WarehouseTargets)
        Populate_WMS_WarehouseTargetsList = New List(Of cls_WMS_WarehouseTargets)
        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                For iCount As Integer = 0 To dtvLines.Count - 1
                    Dim drwLine As DataRowView = CType(dtvLines.Item(iCount), DataRowView)
                    Dim typNew_WMS_WarehouseTargets As New cls_WMS_WarehouseTargets
                    typNew_WMS_WarehouseTargets.ID = CLng(drwLine.Item("ID"))
                    typNew_WMS_WarehouseTargets.WarehouseID = CLng(drwLine.Item("WarehouseID"))
                    typNew_WMS_WarehouseTargets.TargetMonth = CInt(drwLine.Item("TargetMonth"))
                    typNew_WMS_WarehouseTargets.AvgPerSale = CDbl(drwLine.Item("AvgPerSale"))
                    typNew_WMS_WarehouseTargets.ItemsPerTxn = CDbl(drwLine.Item("ItemsPerTxn"))
                    typNew_WMS_WarehouseTargets.StoreTarget = CDbl(drwLine.Item("StoreTarget"))
                    Populate_WMS_WarehouseTargetsList.Add(typNew_WMS_WarehouseTargets)
                    drwLine = Nothing
                Next iCount
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs a single UPDATE inside its own transaction. The result is ExecTransaction's, then
    ''' replaced by CommitTransaction's when execution succeeded, so True means both steps
    ''' succeeded. Any False rolls back and reports the connector's stored error; an exception also
    ''' rolls back before being reported, and the function stays False.
    ''' </summary>
    Public Shared Function UpdateWMS_WarehouseTargets(ByVal typWMS_WarehouseTargets As cls_WMS_WarehouseTargets, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateWMS_WarehouseTargets = False
        Try
            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_WMS_WarehouseTargets(typWMS_WarehouseTargets, typConnection)
            UpdateWMS_WarehouseTargets = typConnection.dbcConnector.ExecTransaction(strSQL)

            If UpdateWMS_WarehouseTargets = True Then
                UpdateWMS_WarehouseTargets = typConnection.dbcConnector.CommitTransaction
            End If
            ' Tested after the commit rather than in an Else, so a failed commit leads to a
            ' rollback just as a failed execute does.
            If UpdateWMS_WarehouseTargets = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same begin, execute, commit and rollback sequence as UpdateWMS_WarehouseTargets, applied to
    ''' one INSERT of the given target; the object's ID is not read, only its other fields.
    ''' </summary>
    Public Shared Function InsertWMS_WarehouseTargets(ByVal typWMS_WarehouseTargets As cls_WMS_WarehouseTargets, ByVal typConnection As clsConnectionVars) As Boolean
        InsertWMS_WarehouseTargets = False
        Try
            Dim strSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Insert_WMS_WarehouseTargets(typWMS_WarehouseTargets, typConnection)
            InsertWMS_WarehouseTargets = typConnection.dbcConnector.ExecTransaction(strSQL)
            If InsertWMS_WarehouseTargets = True Then
                InsertWMS_WarehouseTargets = typConnection.dbcConnector.CommitTransaction()
            End If
            If InsertWMS_WarehouseTargets = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Unlike the update path, this path also clears the connector's stored error after
                ' reporting it.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Replaces every target of a warehouse: deletes all rows carrying its ID, then inserts each
    ''' entry of typWarehouse.WarehouseTargets. It calls ExecTransaction but never BeginTransaction,
    ''' CommitTransaction or RollbackTransaction, so the delete and inserts run in whatever
    ''' transaction the caller has opened, and the caller decides whether to commit after a False.
    ''' The first failing insert ends the method with False, leaving the delete and any earlier
    ''' inserts already executed.
    ''' </summary>
    Public Shared Function SaveWarehouseTargets(ByVal typWarehouse As cls_WMS_Warehouse, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_Delete_WMS_WarehouseTargets(typWarehouse.ID, typConnection)
            SaveWarehouseTargets = typConnection.dbcConnector.ExecTransaction(strSQL)

            If SaveWarehouseTargets = True Then
                For Each typWarehouseTarget In typWarehouse.WarehouseTargets
                    ' Each target is stamped with the owning warehouse's ID before its insert is
                    ' built, so targets of a new warehouse need no WarehouseID of their own; this
                    ' changes the objects in the caller's list.
                    typWarehouseTarget.WarehouseID = typWarehouse.ID

                    strSQL = clsWarehouseTargets.GetSQL_Insert_WMS_WarehouseTargets(typWarehouseTarget, typConnection)
                    SaveWarehouseTargets = typConnection.dbcConnector.ExecTransaction(strSQL)
                    If SaveWarehouseTargets = False Then
                        Exit Function
                    End If
                Next typWarehouseTarget
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an INSERT of every column except ID by string concatenation. Doubles are written with
    ''' the invariant culture so the decimal separator is always a dot: AvgPerSale 12.5 becomes 12.5
    ''' even where the current culture would print 12,5, which SQL would read as two values and so
    ''' break the column count. If building fails, the text returned is an EXEC of LogCriticalError
    ''' with this method's name instead of an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_WarehouseTargets(ByVal typWMS_WarehouseTargets As cls_WMS_WarehouseTargets, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_WMS_WarehouseTargets = ""
        Try
            With typWMS_WarehouseTargets
                GetSQL_Insert_WMS_WarehouseTargets = " INSERT INTO [WMS_WarehouseTargets] "
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & " ( "
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & "  [WarehouseID] "
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & ", [TargetMonth] "
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & ", [AvgPerSale] "
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & ", [ItemsPerTxn] "
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & ", [StoreTarget] "
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & " ) "
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & " VALUES "
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & " ( "
                ' Integral fields carry no decimal separator and are concatenated as they are. For
                ' WarehouseID 3, TargetMonth 2, AvgPerSale 12.5, ItemsPerTxn 1.75 and StoreTarget
                ' 5000 the values part reads ( 3, 2, 12.5, 1.75, 5000 ).
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & "  " & .WarehouseID
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & ", " & .TargetMonth
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & ", " & .AvgPerSale.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & ", " & .ItemsPerTxn.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & ", " & .StoreTarget.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_WarehouseTargets = GetSQL_Insert_WMS_WarehouseTargets & " ) "
            End With
        Catch ex As Exception
            GetSQL_Insert_WMS_WarehouseTargets = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column, WarehouseID included, for the row whose ID
    ''' matches, with the same invariant-culture rule for the doubles; for ID 7 the statement ends
    ''' in WHERE [ID] = 7.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_WarehouseTargets(ByVal typWMS_WarehouseTargets As cls_WMS_WarehouseTargets, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_WMS_WarehouseTargets = ""
        Try
            With typWMS_WarehouseTargets
                GetSQL_Update_WMS_WarehouseTargets = " UPDATE [WMS_WarehouseTargets] "
                GetSQL_Update_WMS_WarehouseTargets = GetSQL_Update_WMS_WarehouseTargets & " SET "
                GetSQL_Update_WMS_WarehouseTargets = GetSQL_Update_WMS_WarehouseTargets & "  [WarehouseID] = " & .WarehouseID
                GetSQL_Update_WMS_WarehouseTargets = GetSQL_Update_WMS_WarehouseTargets & ", [TargetMonth] = " & .TargetMonth
                GetSQL_Update_WMS_WarehouseTargets = GetSQL_Update_WMS_WarehouseTargets & ", [AvgPerSale] = " & .AvgPerSale.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_WarehouseTargets = GetSQL_Update_WMS_WarehouseTargets & ", [ItemsPerTxn] = " & .ItemsPerTxn.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_WarehouseTargets = GetSQL_Update_WMS_WarehouseTargets & ", [StoreTarget] = " & .StoreTarget.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_WarehouseTargets = GetSQL_Update_WMS_WarehouseTargets & " WHERE "
                GetSQL_Update_WMS_WarehouseTargets = GetSQL_Update_WMS_WarehouseTargets & " [ID] "
                GetSQL_Update_WMS_WarehouseTargets = GetSQL_Update_WMS_WarehouseTargets & " = "
                GetSQL_Update_WMS_WarehouseTargets = GetSQL_Update_WMS_WarehouseTargets & .ID
            End With
        Catch ex As Exception
            GetSQL_Update_WMS_WarehouseTargets = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes all target rows of one warehouse, not a single target; SaveWarehouseTargets runs it
    ''' before reinserting the whole list.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_WarehouseTargets(ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_WMS_WarehouseTargets = ""
        Try
            GetSQL_Delete_WMS_WarehouseTargets = " DELETE [WMS_WarehouseTargets] "
            GetSQL_Delete_WMS_WarehouseTargets = GetSQL_Delete_WMS_WarehouseTargets & " WHERE "
            GetSQL_Delete_WMS_WarehouseTargets = GetSQL_Delete_WMS_WarehouseTargets & " [WarehouseID] = " & lWarehouseID

        Catch ex As Exception
            GetSQL_Delete_WMS_WarehouseTargets = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must start with a space and its
    ''' own keyword, as in " WHERE [WarehouseID] = 3"; the empty default selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_WarehouseTargets(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_WMS_WarehouseTargets = ""
        Try
            GetSQL_WMS_WarehouseTargets = " SELECT "
            GetSQL_WMS_WarehouseTargets = GetSQL_WMS_WarehouseTargets & "  [ID] "
            GetSQL_WMS_WarehouseTargets = GetSQL_WMS_WarehouseTargets & ", [WarehouseID] "
            GetSQL_WMS_WarehouseTargets = GetSQL_WMS_WarehouseTargets & ", [TargetMonth] "
            GetSQL_WMS_WarehouseTargets = GetSQL_WMS_WarehouseTargets & ", [AvgPerSale] "
            GetSQL_WMS_WarehouseTargets = GetSQL_WMS_WarehouseTargets & ", [ItemsPerTxn] "
            GetSQL_WMS_WarehouseTargets = GetSQL_WMS_WarehouseTargets & ", [StoreTarget] "
            GetSQL_WMS_WarehouseTargets = GetSQL_WMS_WarehouseTargets & " FROM [WMS_WarehouseTargets] "
            GetSQL_WMS_WarehouseTargets = GetSQL_WMS_WarehouseTargets & sCondition
        Catch ex As Exception
            GetSQL_WMS_WarehouseTargets = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID as the clause " WHERE [ID] = n" and defers to the String overload, which the
    ''' call resolves to because the argument is a String. A missing row therefore yields a new
    ''' object whose numeric fields are all zero.
    ''' </summary>
    Public Shared Function GetWMS_WarehouseTargets(ByVal lWMS_WarehouseTargetsID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_WarehouseTargets
        GetWMS_WarehouseTargets = New cls_WMS_WarehouseTargets
        Try
            GetWMS_WarehouseTargets = GetWMS_WarehouseTargets(" WHERE [ID] = " & lWMS_WarehouseTargetsID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the search and keeps only the first row in the order the database returns it; with no
    ''' match a fresh default object is returned. If an exception escapes before either assignment,
    ''' nothing is assigned and the result is Nothing.
    ''' </summary>
    Public Shared Function GetWMS_WarehouseTargets(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_WarehouseTargets
        Dim colWMS_WarehouseTargetss As New List(Of cls_WMS_WarehouseTargets)
        Try
            Dim strSQL As String = ""
            strSQL = clsWarehouseTargets.GetSQL_WMS_WarehouseTargets(typConnection, sSearchClause)
            colWMS_WarehouseTargetss = clsWarehouseTargets.Populate_WMS_WarehouseTargetsList(typConnection.dbcConnector.GetDataView(strSQL), typConnection)
            If colWMS_WarehouseTargetss.Count > 0 Then
                GetWMS_WarehouseTargets = colWMS_WarehouseTargetss.Item(0)
            Else
                GetWMS_WarehouseTargets = New cls_WMS_WarehouseTargets
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same query path as the single-row lookup but returns every mapped row; an empty list means
    ''' either no match or a failure that was already reported.
    ''' </summary>
    Public Shared Function GetWMS_WarehouseTargetsList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_WarehouseTargets)
        GetWMS_WarehouseTargetsList = New List(Of cls_WMS_WarehouseTargets)
        Try
            Dim strSQL As String = ""

            strSQL = clsWarehouseTargets.GetSQL_WMS_WarehouseTargets(typConnection, sSearchClause)
            GetWMS_WarehouseTargetsList = clsWarehouseTargets.Populate_WMS_WarehouseTargetsList(typConnection.dbcConnector.GetDataView(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
