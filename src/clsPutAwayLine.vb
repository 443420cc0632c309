' Maps rows of the WMS_PutAwayLine table to cls_WMS_PutAwayLine objects and back. It builds
' SELECT, INSERT, UPDATE and DELETE text with the values concatenated in, then runs that text
' through the connector held in clsConnectionVars. Every method reports errors through
' typConnection.chlHandler instead of throwing, and hands back a default object, False, an empty
' view, or a LogCriticalError call in place of SQL. SavePutAwayLines chains the delete and insert
' builders to replace all the lines of one put-away.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsPutAwayLine

    ''' <summary>
    ''' Copies one row of the view into a new line object, so the result is never Nothing. A null
    ''' view or table is reported using the connector's last error. An iRow at or past Count (for
    ''' example iRow 3 on a 3-row view) quietly returns an all-zero object. A cast failure partway
    ''' through leaves the fields read so far filled. The column names must match those selected by
    ''' GetSQL_WMS_PutAwayLine.
    ''' </summary>
    Public Shared Function Populate_WMS_PutAwayLine(dtvView As DataView, _
                           typConnection As clsConnectionVars, _
                           Optional iRow As Integer = 0) As cls_WMS_PutAwayLine

        Dim typThis As New cls_WMS_PutAwayLine

        Try
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf dtvView.Count > iRow Then
                Dim drTemp As DataRowView
                drTemp = dtvView(iRow)
                ' PrincipalID is read last, so a DBNull there loses only that field.
                typThis.ID = drTemp.Item("ID")
                typThis.ProductID = drTemp.Item("ProductID")
                typThis.UOMID = drTemp.Item("UOMID")
                typThis.StockQty = drTemp.Item("StockQty")
                typThis.PickedQty = drTemp.Item("PickedQty")
                typThis.PutAwayID = drTemp.Item("PutAwayID")
                typThis.PrincipalID = drTemp.Item("PrincipalID")
                drTemp = Nothing
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typThis

    End Function

    ''' <summary>
    ''' Builds the UPDATE text and runs it with ExecSQL, returning that Boolean; a False result is
    ''' reported with the connector's last error exception. If building failed, the text is the
    ''' LogCriticalError call, so that call is what gets executed.
    ''' </summary>
    Public Shared Function UpdateWMS_PutAwayLine(typWMS_PutAwayLine As cls_WMS_PutAwayLine, typConnection As clsConnectionVars) As Boolean

        UpdateWMS_PutAwayLine = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_WMS_PutAwayLine(typWMS_PutAwayLine, typConnection)
            UpdateWMS_PutAwayLine = typConnection.dbcConnector.ExecSQL(sSQL)
            If UpdateWMS_PutAwayLine = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Follows the same flow as UpdateWMS_PutAwayLine, using the INSERT builder. The return value
    ''' is only the ExecSQL result, and the new row's ID is not read back into the object.
    ''' </summary>
    Public Shared Function InsertWMS_PutAwayLine(typWMS_PutAwayLine As cls_WMS_PutAwayLine, typConnection As clsConnectionVars) As Boolean

        InsertWMS_PutAwayLine = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_WMS_PutAwayLine(typWMS_PutAwayLine, typConnection)
            InsertWMS_PutAwayLine = typConnection.dbcConnector.ExecSQL(sSQL)
            If InsertWMS_PutAwayLine = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    Public Shared Function GetSQL_Insert_WMS_PutAwayLine(typWMS_PutAwayLine As cls_WMS_PutAwayLine, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typWMS_PutAwayLine
                sSQL = " INSERT INTO [WMS_PutAwayLine] "

                sSQL = sSQL & " ( "
                ' ID is not in the column list, so an insert never writes .ID.
                sSQL = sSQL & "  [ProductID] " '1
                sSQL = sSQL & ", [UOMID] " '1
                sSQL = sSQL & ", [StockQty] " '1
                sSQL = sSQL & ", [PickedQty] " '1
                sSQL = sSQL & ", [PutAwayID] " '1
                sSQL = sSQL & ", [PrincipalID] " '3
                sSQL = sSQL & " ) "

                sSQL = sSQL & " VALUES "

                ' Values are appended unquoted, in the same order as the column list above. For
                ' ProductID 12, UOMID 3, StockQty 5, PickedQty 0, PutAwayID 40 and PrincipalID 7
                ' this gives ( 12, 3, 5, 0, 40, 7 ).
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .ProductID
                sSQL = sSQL & ", " & .UOMID
                sSQL = sSQL & ", " & .StockQty
                sSQL = sSQL & ", " & .PickedQty
                sSQL = sSQL & ", " & .PutAwayID
                sSQL = sSQL & ", " & .PrincipalID
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            ' On any failure the caller receives this EXEC statement instead of an INSERT, and
            ' callers that run the result execute it as it stands.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Sets every data column from the object and targets the row by .ID, so ID 15 ends the text
    ''' with WHERE [ID] = 15. With an ID of 0 from an unpopulated object, only a row whose ID is 0
    ''' would match.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_PutAwayLine(typWMS_PutAwayLine As cls_WMS_PutAwayLine, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typWMS_PutAwayLine
                sSQL = " UPDATE [WMS_PutAwayLine] "

                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [ProductID] = " & .ProductID '1
                sSQL = sSQL & ", [UOMID] = " & .UOMID '1
                sSQL = sSQL & ", [StockQty] = " & .StockQty '1
                sSQL = sSQL & ", [PickedQty] = " & .PickedQty '1
                sSQL = sSQL & ", [PutAwayID] = " & .PutAwayID '1
                sSQL = sSQL & ", [PrincipalID] = " & .PrincipalID '3

                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Removes every line of one put-away rather than a single line; for example, lPutAwayID 40
    ''' gives DELETE [WMS_PutAwayLine] WHERE [PutAwayID] = 40. SavePutAwayLines relies on this to
    ''' clear the lines before re-inserting them.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_PutAwayLines(lPutAwayID As Long, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [WMS_PutAwayLine] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [PutAwayID] = " & lPutAwayID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Selects the same seven columns that Populate_WMS_PutAwayLine reads. sCondition is appended
    ''' verbatim after the table name, which already ends in a space, so it must carry its own WHERE
    ''' or ORDER BY keyword. Left empty, it selects all rows.
    ''' </summary>
    Public Shared Function GetSQL_WMS_PutAwayLine(typConnection As clsConnectionVars,
                Optional sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ProductID] "
            sSQL = sSQL & ", [UOMID] "
            sSQL = sSQL & ", [StockQty] "
            sSQL = sSQL & ", [PickedQty] "
            sSQL = sSQL & ", [PutAwayID] "
            sSQL = sSQL & ", [PrincipalID] "
            sSQL = sSQL & " FROM [WMS_PutAwayLine] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Reads the stored SQL template for the grid named grdStockPutawayProduct and fills its
    ''' placeholders: %PutAwayID% with the given ID, %LangID% from sysInfo.CurrentLanguageID, and
    ''' %IsSelected% always with 0. It then appends the stored ORDER BY and loads the result. The
    ''' columns come from that template, not from GetSQL_WMS_PutAwayLine, and a failure returns an
    ''' empty DataView.
    ''' </summary>
    Public Shared Function GetPutAwayLines(lPutawayID As Long, typConnection As clsConnectionVars) As DataView

        Dim dtvLines As New DataView

        Dim typGridInfo As cls_SQLStatements
        Dim sSql As String

        Try
            typGridInfo = clsGridInfo.GetSQLStatement(" WHERE Name = 'grdStockPutawayProduct'", typConnection)
            sSql = typGridInfo.SQL_Statement.Replace("%PutAwayID%", lPutawayID)
            sSql = sSql.Replace("%LangID%", sysInfo.CurrentLanguageID)
            sSql = sSql.Replace("%IsSelected%", 0)

            sSql = sSql & " ORDER BY " & typGridInfo.Order_By
            dtvLines = typConnection.dbcConnector.GetDataView(sSql)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvLines

    End Function


    ''' <summary>
    ''' Replaces the stored lines of a put-away by first deleting all rows with its ID, then
    ''' inserting each entry of Lines in list order, each as its own ExecTransaction call. The
    ''' result is the outcome of the last statement run, so an empty Lines list returns the delete
    ''' result and leaves no lines stored.
    ''' </summary>
    Public Shared Function SavePutAwayLines(typPutAway As cls_WMS_PutAway, typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSQL As String = ""
            'Delete lines first (if any exist)

            sSQL = GetSQL_Delete_WMS_PutAwayLines(typPutAway.ID, typConnection)
            SavePutAwayLines = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' A failed delete stops here before any insert, so the old lines are not left
            ' alongside re-added copies.
            If Not SavePutAwayLines Then : Exit Function : End If
            'Re-add them again (if any exist)
            Dim iLoop As Integer
            For iLoop = 0 To typPutAway.Lines.Count - 1
                ' Overwrites PutAwayID on the caller's own line objects, so each insert points at
                ' this put-away whatever the line held before.
                typPutAway.Lines(iLoop).PutAwayID = typPutAway.ID
                sSQL = GetSQL_Insert_WMS_PutAwayLine(typPutAway.Lines(iLoop), typConnection)
                SavePutAwayLines = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' The first failed insert ends the loop with False. Lines after it are not
                ' attempted, while the delete and the earlier inserts have already been sent.
                If Not SavePutAwayLines Then : Exit For : End If
            Next iLoop

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            SavePutAwayLines = False
        End Try

    End Function

End Class
