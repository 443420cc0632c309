' Stock adjustment lines are read and written by building T-SQL text through string concatenation
' and running it through the connector held in clsConnectionVars. Reads go
' GetSQL_WMS_StockAdjustmentLine → GetDataSet → Populate_WMS_StockAdjustmentLineList, which maps
' rows into objects, and the single-record getters take the first result or a blank object. Insert
' and Update each wrap one statement in their own begin, execute and commit sequence.
' SaveStockAdjustmentLines only calls ExecTransaction and never begins, commits or rolls back
' itself. Failures go to the handler's Err_Handler and surface as False, an empty list, a blank
' object, or a LogCriticalError call returned in place of the SQL.
Imports CentralHandlerLibrary.Handler
Imports DBConnector
Public Class clsStockAdjustmentLine
    ''' <summary>
    ''' When the connector reports the dataset empty, an empty list comes back. An Error result
    ''' reports the connector's stored exception and also returns an empty list. Each column is
    ''' converted straight from the row, so a DBNull in any of the four columns throws into the
    ''' Catch, and the rows already added stay in the returned list.
    ''' </summary>
    Public Shared Function Populate_WMS_StockAdjustmentLineList(dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_WMS_StockAdjustmentLine)
        Populate_WMS_StockAdjustmentLineList = New List(Of cls_WMS_StockAdjustmentLine)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' Only the first table of the dataset is read.
                    For Each rdrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typNewWMS_StockAdjustmentLine As New cls_WMS_StockAdjustmentLine
                        typNewWMS_StockAdjustmentLine.ID = rdrRow("ID")
                        typNewWMS_StockAdjustmentLine.StockAdjustmentID = rdrRow("StockAdjustmentID")
                        typNewWMS_StockAdjustmentLine.ProductCost = rdrRow("ProductCost")
                        typNewWMS_StockAdjustmentLine.StockTransactionID = rdrRow("StockTransactionID")
                        Populate_WMS_StockAdjustmentLineList.Add(typNewWMS_StockAdjustmentLine)
                        rdrRow = Nothing
                    Next
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The statement runs inside its own transaction. True is returned only after both the execute
    ''' and the commit succeed. A failed execute or commit rolls back and reports the connector's
    ''' stored exception.
    ''' </summary>
    Public Shared Function UpdateWMS_StockAdjustmentLine(typWMS_StockAdjustmentLine As cls_WMS_StockAdjustmentLine, typConnection As clsConnectionVars) As Boolean
        UpdateWMS_StockAdjustmentLine = False
        Dim strSQL As String
        Try
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_WMS_StockAdjustmentLine(typWMS_StockAdjustmentLine, typConnection)
            UpdateWMS_StockAdjustmentLine = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' The commit result overwrites the execute result, so a failed commit also takes the
            ' rollback branch below.
            If UpdateWMS_StockAdjustmentLine Then UpdateWMS_StockAdjustmentLine = typConnection.dbcConnector.CommitTransaction()
            If Not UpdateWMS_StockAdjustmentLine Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same begin, execute, commit and rollback sequence as the update. The difference is that the
    ''' connector's stored error is cleared once it has been reported.
    ''' </summary>
    Public Shared Function InsertWMS_StockAdjustmentLine(typWMS_StockAdjustmentLine As cls_WMS_StockAdjustmentLine, typConnection As clsConnectionVars) As Boolean
        InsertWMS_StockAdjustmentLine = False
        Dim strSQL As String
        Try
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_WMS_StockAdjustmentLine(typWMS_StockAdjustmentLine, typConnection)
            InsertWMS_StockAdjustmentLine = typConnection.dbcConnector.ExecTransaction(strSQL)
            If InsertWMS_StockAdjustmentLine Then InsertWMS_StockAdjustmentLine = typConnection.dbcConnector.CommitTransaction()
            If Not InsertWMS_StockAdjustmentLine Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' One line is inserted per transaction, each linked to lStockAdjustmentID and to that
    ''' transaction's ID, with the product's cost price. The cost is looked up only when ProductID
    ''' differs from the previous transaction's. For example, products 5, 5, 7, 5 trigger three
    ''' lookups. The first failed insert returns False at once. An empty list also returns False,
    ''' because blnResult is never set.
    ''' </summary>
    Public Shared Function SaveStockAdjustmentLines(lstTransactions As List(Of cls_WMS_StockTransaction), lStockAdjustmentID As Long, typConnection As clsConnectionVars) As Boolean
        Try
            Dim decCostPrice As Decimal
            Dim lProductID As Long
            Dim blnResult As Boolean
            For Each typTransaction In lstTransactions
                ' lProductID starts at 0, so a first transaction with ProductID 0 skips the lookup
                ' and is saved with cost 0.
                If lProductID <> typTransaction.ProductID Then
                    ' Only the date part of DocumentDate is passed, and the cost is taken from the
                    ' first transaction of each run of the same product.
                    decCostPrice = Pricing.clsProductCost.GetProductCost(typTransaction.DocumentDate.Date, typTransaction.ProductID, typConnection.chlHandler, typConnection.prmParameters).CostPrice
                    lProductID = typTransaction.ProductID
                End If
                Dim typStockAdjustmentLine As New cls_WMS_StockAdjustmentLine With {.StockAdjustmentID = lStockAdjustmentID, .StockTransactionID = typTransaction.ID, .ProductCost = decCostPrice}
                Dim strSQL As String
                strSQL = GetSQL_Insert_WMS_StockAdjustmentLine(typStockAdjustmentLine, typConnection)

                ' Inserts that already ran are not rolled back by this method when a later one
                ' fails.
                blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                If Not blnResult Then Return False

            Next
            Return blnResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Values are concatenated as literals, with IDs as integers and ProductCost in round-trip
    ''' format under the invariant culture, so a decimal comma never appears. For StockAdjustmentID
    ''' 3, cost 12.5 and transaction 40, the VALUES part reads "3, 12.5, 40". ID is left out of the
    ''' column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_StockAdjustmentLine(typWMS_StockAdjustmentLine As cls_WMS_StockAdjustmentLine, typConnection As clsConnectionVars) As String
        GetSQL_Insert_WMS_StockAdjustmentLine = ""
        Try
            With typWMS_StockAdjustmentLine
                GetSQL_Insert_WMS_StockAdjustmentLine = " INSERT INTO [WMS_StockAdjustmentLine] "
                GetSQL_Insert_WMS_StockAdjustmentLine = GetSQL_Insert_WMS_StockAdjustmentLine & " ( "
                GetSQL_Insert_WMS_StockAdjustmentLine = GetSQL_Insert_WMS_StockAdjustmentLine & "  [StockAdjustmentID] "
                GetSQL_Insert_WMS_StockAdjustmentLine = GetSQL_Insert_WMS_StockAdjustmentLine & ", [ProductCost] "
                GetSQL_Insert_WMS_StockAdjustmentLine = GetSQL_Insert_WMS_StockAdjustmentLine & ", [StockTransactionID] "
                GetSQL_Insert_WMS_StockAdjustmentLine = GetSQL_Insert_WMS_StockAdjustmentLine & " ) "
                GetSQL_Insert_WMS_StockAdjustmentLine = GetSQL_Insert_WMS_StockAdjustmentLine & " VALUES "
                GetSQL_Insert_WMS_StockAdjustmentLine = GetSQL_Insert_WMS_StockAdjustmentLine & " ( "
                GetSQL_Insert_WMS_StockAdjustmentLine = GetSQL_Insert_WMS_StockAdjustmentLine & "  " & .StockAdjustmentID
                GetSQL_Insert_WMS_StockAdjustmentLine = GetSQL_Insert_WMS_StockAdjustmentLine & ", " & .ProductCost.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_StockAdjustmentLine = GetSQL_Insert_WMS_StockAdjustmentLine & ", " & .StockTransactionID
                GetSQL_Insert_WMS_StockAdjustmentLine = GetSQL_Insert_WMS_StockAdjustmentLine & " ) "
            End With

        Catch ex As Exception
            ' On failure the caller gets a LogCriticalError procedure call naming this method
            ' instead of the insert text.
            GetSQL_Insert_WMS_StockAdjustmentLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' All three data columns of the row whose ID matches the object's ID are overwritten, using
    ''' the same literal formatting as the insert.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_StockAdjustmentLine(typWMS_StockAdjustmentLine As cls_WMS_StockAdjustmentLine, typConnection As clsConnectionVars) As String
        GetSQL_Update_WMS_StockAdjustmentLine = ""
        Try
            With typWMS_StockAdjustmentLine
                GetSQL_Update_WMS_StockAdjustmentLine = " UPDATE [WMS_StockAdjustmentLine] "
                GetSQL_Update_WMS_StockAdjustmentLine = GetSQL_Update_WMS_StockAdjustmentLine & " SET "
                GetSQL_Update_WMS_StockAdjustmentLine = GetSQL_Update_WMS_StockAdjustmentLine & " [StockAdjustmentID] = " & .StockAdjustmentID
                GetSQL_Update_WMS_StockAdjustmentLine = GetSQL_Update_WMS_StockAdjustmentLine & ", [ProductCost] = " & .ProductCost.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_StockAdjustmentLine = GetSQL_Update_WMS_StockAdjustmentLine & ", [StockTransactionID] = " & .StockTransactionID
                GetSQL_Update_WMS_StockAdjustmentLine = GetSQL_Update_WMS_StockAdjustmentLine & " WHERE "
                GetSQL_Update_WMS_StockAdjustmentLine = GetSQL_Update_WMS_StockAdjustmentLine & " [ID] "
                GetSQL_Update_WMS_StockAdjustmentLine = GetSQL_Update_WMS_StockAdjustmentLine & " = "
                GetSQL_Update_WMS_StockAdjustmentLine = GetSQL_Update_WMS_StockAdjustmentLine & .ID
            End With

        Catch ex As Exception
            GetSQL_Update_WMS_StockAdjustmentLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the object's ID is used; its other fields are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_StockAdjustmentLine(typWMS_StockAdjustmentLine As cls_WMS_StockAdjustmentLine, typConnection As clsConnectionVars) As String
        Try
            GetSQL_Delete_WMS_StockAdjustmentLine = " DELETE [WMS_StockAdjustmentLine] "
            GetSQL_Delete_WMS_StockAdjustmentLine = GetSQL_Delete_WMS_StockAdjustmentLine & " WHERE "
            GetSQL_Delete_WMS_StockAdjustmentLine = GetSQL_Delete_WMS_StockAdjustmentLine & " [ID] = " & typWMS_StockAdjustmentLine.ID

        Catch ex As Exception
            GetSQL_Delete_WMS_StockAdjustmentLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must bring its own leading
    ''' space and keyword, as in " WHERE [StockAdjustmentID] = 3". An empty condition selects every
    ''' line.
    ''' </summary>
    Public Shared Function GetSQL_WMS_StockAdjustmentLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Try
            GetSQL_WMS_StockAdjustmentLine = " SELECT "
            GetSQL_WMS_StockAdjustmentLine = GetSQL_WMS_StockAdjustmentLine & "  [ID] "
            GetSQL_WMS_StockAdjustmentLine = GetSQL_WMS_StockAdjustmentLine & ", [StockAdjustmentID] "
            GetSQL_WMS_StockAdjustmentLine = GetSQL_WMS_StockAdjustmentLine & ", [ProductCost] "
            GetSQL_WMS_StockAdjustmentLine = GetSQL_WMS_StockAdjustmentLine & ", [StockTransactionID] "
            GetSQL_WMS_StockAdjustmentLine = GetSQL_WMS_StockAdjustmentLine & " FROM [WMS_StockAdjustmentLine] "
            GetSQL_WMS_StockAdjustmentLine = GetSQL_WMS_StockAdjustmentLine & sCondition

        Catch ex As Exception
            GetSQL_WMS_StockAdjustmentLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' A " WHERE [ID] = n" clause is built and passed to the clause overload. The blank object
    ''' assigned first is returned only if this method itself throws.
    ''' </summary>
    Public Shared Function GetWMS_StockAdjustmentLine(lWMS_StockAdjustmentLineID As Long, typConnection As clsConnectionVars) As cls_WMS_StockAdjustmentLine
        GetWMS_StockAdjustmentLine = New cls_WMS_StockAdjustmentLine
        Try
            GetWMS_StockAdjustmentLine = GetWMS_StockAdjustmentLine(" WHERE [ID] = " & lWMS_StockAdjustmentLineID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' The first matching row is returned. When nothing matches or an error occurs, a new blank
    ''' object with ID 0 is returned instead, so callers detect "not found" by checking ID rather
    ''' than Nothing.
    ''' </summary>
    Public Shared Function GetWMS_StockAdjustmentLine(sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_StockAdjustmentLine
        Try
            Dim strSQL As String
            Dim lstResult As List(Of cls_WMS_StockAdjustmentLine)
            strSQL = GetSQL_WMS_StockAdjustmentLine(typConnection, sSearchClause)
            lstResult = Populate_WMS_StockAdjustmentLineList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            If lstResult.Count > 0 Then
                Return lstResult(0)
            End If
            Return New cls_WMS_StockAdjustmentLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return New cls_WMS_StockAdjustmentLine

        End Try
    End Function
    ''' <summary>
    ''' Every matching line is returned in dataset order. If building the SQL or fetching the
    ''' dataset throws, the result stays the empty list created first.
    ''' </summary>
    Public Shared Function GetWMS_StockAdjustmentLineList(sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_StockAdjustmentLine)
        GetWMS_StockAdjustmentLineList = New List(Of cls_WMS_StockAdjustmentLine)
        Try
            Dim strSQL As String
            strSQL = GetSQL_WMS_StockAdjustmentLine(typConnection, sSearchClause)
            GetWMS_StockAdjustmentLineList = Populate_WMS_StockAdjustmentLineList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
