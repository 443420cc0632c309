''' <summary>
''' Maps rows of the StockOrderPrePlanning table to and from cls_StockOrderPrePlanning objects and
''' builds the INSERT, UPDATE, DELETE and SELECT text for them by string concatenation. The
''' single-row Insert and Update functions each open, execute and commit their own transaction,
''' rolling back and reporting through typConnection.chlHandler when any step returns False or
''' throws. SaveStockOrderPrePlanning instead runs one statement per entry through ExecTransaction
''' without beginning or committing, so it works inside a transaction the caller controls. On
''' failure, functions report the error and return their starting value: an empty object, False, an
''' empty string, or Nothing.
''' </summary>
Public Class clsStockOrderPrePlanning


    ''' <summary>
    ''' Copies the row at iRow into a new object; if iRow is not below Count (e.g. Count 3, iRow 3)
    ''' the empty object is returned unchanged. The view must supply ID, StockOrderLineID,
    ''' BinLocationID and QtyPreBooked columns, and QtyPreBooked is stored as Qty.
    ''' </summary>
    Public Shared Function Populate_StockOrderPrePlanning(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_StockOrderPrePlanning

        Populate_StockOrderPrePlanning = New cls_StockOrderPrePlanning

        Dim drwCurrentRow As DataRowView

        Try

            ' No exception exists on this path, so the connector's last stored error is what gets
            ' reported.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                If dtvLines.Count > iRow Then

                    drwCurrentRow = dtvLines.Item(iRow)

                    Populate_StockOrderPrePlanning.ID = drwCurrentRow.Item("ID")
                    Populate_StockOrderPrePlanning.StockOrderLineID = drwCurrentRow.Item("StockOrderLineID")
                    Populate_StockOrderPrePlanning.BinLocationID = drwCurrentRow.Item("BinLocationID")
                    Populate_StockOrderPrePlanning.Qty = drwCurrentRow.Item("QtyPreBooked")

                    drwCurrentRow = Nothing

                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when both the UPDATE and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateStockOrderPrePlanning(ByVal typStockOrderPrePlanning As cls_StockOrderPrePlanning, ByVal typConnection As clsConnectionVars) As Boolean

        UpdateStockOrderPrePlanning = False

        Try

            Dim s_Sql As String = ""

            typConnection.dbcConnector.BeginTransaction()

            s_Sql = GetSQL_Update_StockOrderPrePlanning(typStockOrderPrePlanning, typConnection)

            UpdateStockOrderPrePlanning = typConnection.dbcConnector.ExecTransaction(s_Sql)

            ' Commit is attempted only after a successful execute; a failed commit also falls into
            ' the rollback branch below.
            If UpdateStockOrderPrePlanning = True Then UpdateStockOrderPrePlanning = typConnection.dbcConnector.CommitTransaction()

            ' Covers both a failed execute and a failed commit, undoing the transaction before
            ' reporting the connector's stored error.
            If UpdateStockOrderPrePlanning = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception thrown anywhere after BeginTransaction still rolls back before being
            ' reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Same begin, execute, commit sequence as UpdateStockOrderPrePlanning, but for a new row.
    ''' </summary>
    Public Shared Function InsertStockOrderPrePlanning(ByVal typStockOrderPrePlanning As cls_StockOrderPrePlanning, ByVal typConnection As clsConnectionVars) As Boolean

        InsertStockOrderPrePlanning = False

        Try

            Dim s_Sql As String = ""

            typConnection.dbcConnector.BeginTransaction()

            s_Sql = GetSQL_Insert_StockOrderPrePlanning(typStockOrderPrePlanning, typConnection)

            InsertStockOrderPrePlanning = typConnection.dbcConnector.ExecTransaction(s_Sql)

            If InsertStockOrderPrePlanning = True Then InsertStockOrderPrePlanning = typConnection.dbcConnector.CommitTransaction()

            If InsertStockOrderPrePlanning = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Clears the connector's stored error after reporting it, so a later
                ' GetErrorException call does not return this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' ID is not written, so the new row's key comes from the database side. Values are inserted
    ''' unquoted; StockOrderLineID 12, BinLocationID 4 and Qty 5 give "VALUES (  12, 4, 5 )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_StockOrderPrePlanning(ByVal typStockOrderPrePlanning As cls_StockOrderPrePlanning, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_StockOrderPrePlanning = ""

        Try

            With typStockOrderPrePlanning

                GetSQL_Insert_StockOrderPrePlanning = " INSERT INTO [StockOrderPrePlanning] "
                GetSQL_Insert_StockOrderPrePlanning = GetSQL_Insert_StockOrderPrePlanning & " ( "
                GetSQL_Insert_StockOrderPrePlanning = GetSQL_Insert_StockOrderPrePlanning & "  [StockOrderLineID] "
                GetSQL_Insert_StockOrderPrePlanning = GetSQL_Insert_StockOrderPrePlanning & ", [BinLocationID] "
                GetSQL_Insert_StockOrderPrePlanning = GetSQL_Insert_StockOrderPrePlanning & ", [Qty] "
                GetSQL_Insert_StockOrderPrePlanning = GetSQL_Insert_StockOrderPrePlanning & " ) "
                GetSQL_Insert_StockOrderPrePlanning = GetSQL_Insert_StockOrderPrePlanning & " VALUES "
                GetSQL_Insert_StockOrderPrePlanning = GetSQL_Insert_StockOrderPrePlanning & " ( "
                GetSQL_Insert_StockOrderPrePlanning = GetSQL_Insert_StockOrderPrePlanning & "  " & .StockOrderLineID
                GetSQL_Insert_StockOrderPrePlanning = GetSQL_Insert_StockOrderPrePlanning & ", " & .BinLocationID
                GetSQL_Insert_StockOrderPrePlanning = GetSQL_Insert_StockOrderPrePlanning & ", " & .Qty
                GetSQL_Insert_StockOrderPrePlanning = GetSQL_Insert_StockOrderPrePlanning & " ) "

            End With


        Catch ex As Exception
            ' On failure the returned text is an EXEC LogCriticalError call naming this method, so
            ' a caller that executes the string runs that procedure rather than a partly built
            ' statement.
            GetSQL_Insert_StockOrderPrePlanning = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Overwrites all three data columns of the row whose key matches .ID; with ID 7 the statement
    ''' ends "WHERE  [ID]  = 7".
    ''' </summary>
    Public Shared Function GetSQL_Update_StockOrderPrePlanning(ByVal typStockOrderPrePlanning As cls_StockOrderPrePlanning, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_StockOrderPrePlanning = ""

        Try

            With typStockOrderPrePlanning

                GetSQL_Update_StockOrderPrePlanning = " UPDATE [StockOrderPrePlanning] "
                GetSQL_Update_StockOrderPrePlanning = GetSQL_Update_StockOrderPrePlanning & " SET "
                GetSQL_Update_StockOrderPrePlanning = GetSQL_Update_StockOrderPrePlanning & "  [StockOrderLineID] = " & .StockOrderLineID
                GetSQL_Update_StockOrderPrePlanning = GetSQL_Update_StockOrderPrePlanning & ", [BinLocationID] = " & .BinLocationID
                GetSQL_Update_StockOrderPrePlanning = GetSQL_Update_StockOrderPrePlanning & ", [Qty] = " & .Qty
                GetSQL_Update_StockOrderPrePlanning = GetSQL_Update_StockOrderPrePlanning & " WHERE "
                GetSQL_Update_StockOrderPrePlanning = GetSQL_Update_StockOrderPrePlanning & " [ID] "
                GetSQL_Update_StockOrderPrePlanning = GetSQL_Update_StockOrderPrePlanning & " = "
                GetSQL_Update_StockOrderPrePlanning = GetSQL_Update_StockOrderPrePlanning & .ID

            End With

        Catch ex As Exception
            GetSQL_Update_StockOrderPrePlanning = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Only the ID is used; ID 7 gives "DELETE [StockOrderPrePlanning]  WHERE  [ID] = 7", which
    ''' T-SQL accepts without FROM.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockOrderPrePlanning(ByVal typStockOrderPrePlanning As cls_StockOrderPrePlanning, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_StockOrderPrePlanning = ""

        Try

            GetSQL_Delete_StockOrderPrePlanning = " DELETE [StockOrderPrePlanning] "
            GetSQL_Delete_StockOrderPrePlanning = GetSQL_Delete_StockOrderPrePlanning & " WHERE "
            GetSQL_Delete_StockOrderPrePlanning = GetSQL_Delete_StockOrderPrePlanning & " [ID] = " & typStockOrderPrePlanning.ID


        Catch ex As Exception
            GetSQL_Delete_StockOrderPrePlanning = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' sCondition is appended as is after the FROM clause, so it must begin with a space, such as "
    ''' WHERE [StockOrderLineID] = 12"; the empty default selects every row.
    ''' </summary>
    Public Shared Function GetSQL_StockOrderPrePlanning(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_StockOrderPrePlanning = ""

        Try

            GetSQL_StockOrderPrePlanning = " SELECT "
            GetSQL_StockOrderPrePlanning = GetSQL_StockOrderPrePlanning & "  [ID] "
            GetSQL_StockOrderPrePlanning = GetSQL_StockOrderPrePlanning & ", [StockOrderLineID] "
            GetSQL_StockOrderPrePlanning = GetSQL_StockOrderPrePlanning & ", [BinLocationID] "
            GetSQL_StockOrderPrePlanning = GetSQL_StockOrderPrePlanning & ", [Qty] "
            GetSQL_StockOrderPrePlanning = GetSQL_StockOrderPrePlanning & " FROM [StockOrderPrePlanning] "
            GetSQL_StockOrderPrePlanning = GetSQL_StockOrderPrePlanning & sCondition

        Catch ex As Exception
            GetSQL_StockOrderPrePlanning = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' The query text is not built here but read from the grid definition named
    ''' grdStockOrderPrePlanningLines, then its %LangID% and %StockOrderID% placeholders are
    ''' replaced with the current language and the requested order.
    ''' </summary>
    Public Shared Function GetStockOrderPrePlanningLines(ByVal lStockOrderID As Long, ByVal typConnection As clsConnectionVars) As DataView

        GetStockOrderPrePlanningLines = Nothing

        Try

            Dim s_Sql As String = ""

            s_Sql = clsGridInfo.GetSQLStatement(" WHERE Name = " & typConnection.dbcConnector.Str2SQL("grdStockOrderPrePlanningLines"), typConnection).SQL_Statement
            s_Sql = s_Sql.Replace("%LangID%", sysInfo.CurrentLanguageID)
            s_Sql = s_Sql.Replace("%StockOrderID%", lStockOrderID)
            Dim ds_View As DataSet = typConnection.dbcConnector.GetDataSet(s_Sql)
            Dim tefError As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(ds_View)

            ' Only the Error outcome is reported and leaves the result as Nothing; any other
            ' outcome, including an empty result, goes on to wrap the first table in a DataView.
            If tefError = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            Else
                gcmlFunction.SetDefault(ds_View, "")
                gcmlFunction.MakeDefault(ds_View, "")

                GetStockOrderPrePlanningLines = New DataView(ds_View.Tables(0))

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Writes every pre-planning entry of the stock order line at index iLineCounter. It runs each
    ''' statement with ExecTransaction but neither begins nor commits, leaving both to the caller.
    ''' With no entries the loop is skipped and True is returned.
    ''' </summary>
    Public Shared Function SaveStockOrderPrePlanning(ByVal typStockOrder As cls_StockOrder, ByVal iLineCounter As Integer, ByVal typConnection As clsConnectionVars, ByVal bEditingReceipted As Boolean) As Boolean
        Try

            SaveStockOrderPrePlanning = True

            Dim sSQL As String = ""

            For Each oStockOrderPrePlanning As cls_StockOrderPrePlanning In typStockOrder.StockOrderLines(iLineCounter).PrePlanningLines

                ' Each entry is linked to its parent line here, so the line's ID must already be
                ' set before this runs, including for a line saved in the same pass.
                oStockOrderPrePlanning.StockOrderLineID = typStockOrder.StockOrderLines(iLineCounter).ID

                ' Qty 0 with ID 0 was never stored and is skipped, while Qty 0 with a stored ID
                ' deletes that row. A nonzero Qty with no bin (BinLocationID 0 or less) also
                ' deletes, and otherwise ID 0 inserts and any other ID updates. For example, ID 7,
                ' Qty 3 and BinLocationID 0 deletes row 7.
                If oStockOrderPrePlanning.Qty = 0 Then
                    If oStockOrderPrePlanning.ID = 0 Then
                        Continue For
                    Else
                        sSQL = clsStockOrderPrePlanning.GetSQL_Delete_StockOrderPrePlanning(oStockOrderPrePlanning, typConnection)
                    End If
                Else
                    If oStockOrderPrePlanning.BinLocationID <= 0 Then
                        sSQL = clsStockOrderPrePlanning.GetSQL_Delete_StockOrderPrePlanning(oStockOrderPrePlanning, typConnection)
                    Else
                        If oStockOrderPrePlanning.ID = 0 Then
                            sSQL = clsStockOrderPrePlanning.GetSQL_Insert_StockOrderPrePlanning(oStockOrderPrePlanning, typConnection) & vbNewLine
                        Else
                            sSQL = clsStockOrderPrePlanning.GetSQL_Update_StockOrderPrePlanning(oStockOrderPrePlanning, typConnection) & vbNewLine
                        End If
                    End If
                End If

                ' Stops at the first failed statement and returns False; statements already run
                ' stay in the caller's transaction for it to commit or roll back.
                SaveStockOrderPrePlanning = typConnection.dbcConnector.ExecTransaction(sSQL)
                If SaveStockOrderPrePlanning = False Then Exit For

            Next

        Catch ex As Exception
            ' An exception also returns False, so the caller sees it the same way as a failed
            ' statement.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            SaveStockOrderPrePlanning = False
        End Try


    End Function

End Class
