' Loads pallet-load lines from the database into cls_WMS_PalletLoadLine objects and writes changes
' to those lines back. On the read side, GetSQL_WMS_PalletLoadLine builds a SELECT with an
' optional appended clause. GetWMS_PalletLoadLine runs that query, and Populate_WMS_PalletLoadLine
' copies one row into an object. GetPalletLoadLines instead takes its rows from a stored grid
' query through GetPalletLoadLinesView and populates one object per row. On the write side, the
' GetSQL_Insert/Update/Delete builders produce the statements, which run one at a time through
' ExecSQL or, in SaveLines, once per line through ExecTransaction. Exceptions caught here go to
' the connection's chlHandler, and the methods return a default object, False, an empty list or
' Nothing.
Imports DBConnector

''' <summary>
''' Every member is Shared and receives a clsConnectionVars: its dbcConnector runs the SQL and its
''' chlHandler receives errors, so the class keeps no state of its own between calls.
''' </summary>
Public Class clsPalletLoadLine

    '*******************************************************************************************************************************************************
    ' Populate_WMS_PalletLoadLine: This function fill classes for WMS_PalletLoadLine
    '*******************************************************************************************************************************************************
    Public Shared Function Populate_WMS_PalletLoadLine(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_WMS_PalletLoadLine
        ' The object is created before the Try, so callers always get an instance; when no row is
        ' read it keeps its default field values.
        Dim typWMS_PalletLoadLine As New cls_WMS_PalletLoadLine

        Try
            ' A missing view or a view without a table is reported with the connector's last error
            ' exception, not with an exception of this method.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf dtvLines.Count > iRow Then
                Dim tDRV As DataRowView = dtvLines(iRow)

                ' These four columns go through CLng, so a DBNull in any of them throws into the
                ' Catch, and the caller gets an object filled only up to the failing column.
                typWMS_PalletLoadLine.ID = CLng(tDRV("ID"))
                typWMS_PalletLoadLine.PalletLoadID = CLng(tDRV("PalletLoadID"))
                typWMS_PalletLoadLine.PackageID = CLng(tDRV("PackageID"))
                typWMS_PalletLoadLine.SalesOrderLineID = CLng(tDRV("SalesOrderLineID"))

                ' SalesOrderID and PalletNo come from LEFT JOINs and can be DBNull. A DBNull
                ' SalesOrderID is skipped, so the field keeps its default value.
                If Not IsDBNull(tDRV("SalesOrderID")) Then typWMS_PalletLoadLine._SalesOrderID = CLng(tDRV("SalesOrderID"))
                ' ToString turns a DBNull PalletNo into an empty string, so a line with no
                ' matching package gets "" instead of an exception.
                typWMS_PalletLoadLine._PalletNo = tDRV("PalletNo").ToString

                tDRV = Nothing
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_PalletLoadLine
    End Function

    '*******************************************************************************************************************************************************
    ' UpdateWMS_PalletLoadLine: This function is used, in order to update a record in WMS_PalletLoadLine table.
    '*******************************************************************************************************************************************************
    Public Shared Function UpdateWMS_PalletLoadLine(ByVal typWMS_PalletLoadLine As cls_WMS_PalletLoadLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            ' If the builder fails, it returns its LogCriticalError call text, and that text is
            ' what ExecSQL then runs.
            sSQL = GetSQL_Update_WMS_PalletLoadLine(typWMS_PalletLoadLine, typConnection)

            blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            ' A False from ExecSQL is reported with the connector's last error exception, and the
            ' caller still receives False.
            If blnReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    '*******************************************************************************************************************************************************
    ' InsertWMS_PalletLoadLine: This function is used, in order to insert a record in WMS_PalletLoadLine table.
    '*******************************************************************************************************************************************************
    Public Shared Function InsertWMS_PalletLoadLine(ByVal typWMS_PalletLoadLine As cls_WMS_PalletLoadLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            ' The insert sends only PalletLoadID, PackageID and SalesOrderLineID and reads nothing
            ' back, so the object's ID is left as it was after the insert.
            sSQL = GetSQL_Insert_WMS_PalletLoadLine(typWMS_PalletLoadLine, typConnection)

            blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If blnReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function


    '*******************************************************************************************************************************************************
    ' SaveLines: This procedure saves lines of the selected WMS_PalletLoad record.
    '*******************************************************************************************************************************************************
    Public Shared Function SaveLines(ByVal typPalletLoad As cls_WMS_PalletLoad, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            ' Starting at True means a load with no lines and no deleted IDs returns True without
            ' running any statement.
            Dim blnReturn As Boolean = True
            Dim sSQL As String = ""

            'Save new/modified lines
            For i As Integer = 0 To typPalletLoad.PalletLines.Count - 1
                ' Each line is stamped with the parent's ID before its SQL is built, so
                ' typPalletLoad.ID must already hold the saved load's ID when SaveLines is called.
                typPalletLoad.PalletLines(i).PalletLoadID = typPalletLoad.ID

                ' ID 0 marks a line not yet stored. For example, lines with IDs 0 and 57 produce
                ' one INSERT and one UPDATE ending in WHERE [ID] = 57.
                If typPalletLoad.PalletLines(i).ID = 0 Then
                    sSQL = GetSQL_Insert_WMS_PalletLoadLine(typPalletLoad.PalletLines(i), typConnection)
                Else
                    sSQL = GetSQL_Update_WMS_PalletLoadLine(typPalletLoad.PalletLines(i), typConnection)
                End If

                ' Each statement goes to ExecTransaction on its own. The first False returns at
                ' once without calling the error handler, so later lines and all deletions are not
                ' run.
                blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                If blnReturn = False Then Return False
            Next

            'Delete Lines
            For i As Integer = 0 To typPalletLoad.DeletedPalletLineIDs.Count - 1
                sSQL = GetSQL_Delete_WMS_PalletLoadLine(typPalletLoad.DeletedPalletLineIDs(i), typConnection)

                blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                If blnReturn = False Then Return False
            Next

            Return blnReturn
        Catch ex As Exception

            ' Only exceptions reach the handler here; a False from ExecTransaction has already
            ' returned without being reported.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    '*******************************************************************************************************************************************************
    ' GetSQL_Insert_WMS_PalletLoadLine: This function returns the SQL query that inserts a record in WMS_PalletLoadLine table.
    '*******************************************************************************************************************************************************
    Public Shared Function GetSQL_Insert_WMS_PalletLoadLine(ByVal typWMS_PalletLoadLine As cls_WMS_PalletLoadLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typWMS_PalletLoadLine

                ' The three values are appended without quotes, so each must render as a plain
                ' number; for example, 12, 340 and 9 give VALUES ( 12, 340, 9 ).
                sSQL = " INSERT INTO [WMS_PalletLoadLine] "
                sSQL += " ( "
                sSQL += "  [PalletLoadID] "
                sSQL += ", [PackageID] "
                sSQL += ", [SalesOrderLineID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .PalletLoadID
                sSQL += ", " & .PackageID
                sSQL += ", " & .SalesOrderLineID
                sSQL += " ) "

            End With

        Catch ex As Exception
            ' On failure, the returned text calls LogCriticalError with this method's name, so a
            ' caller that executes the result runs that call instead of a half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    '*******************************************************************************************************************************************************
    ' GetSQL_Update_WMS_PalletLoadLine: This function returns the SQL query that updates a record in WMS_PalletLoadLine table.
    '*******************************************************************************************************************************************************
    Public Shared Function GetSQL_Update_WMS_PalletLoadLine(ByVal typWMS_PalletLoadLine As cls_WMS_PalletLoadLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typWMS_PalletLoadLine

                ' All three data columns are rewritten from the object whether they changed or
                ' not, and .ID selects the row; ID 57 ends the text with WHERE [ID] = 57.
                sSQL = " UPDATE [WMS_PalletLoadLine] "
                sSQL += " SET "
                sSQL += "  [PalletLoadID] = " & .PalletLoadID
                sSQL += ", [PackageID] = " & .PackageID
                sSQL += ", [SalesOrderLineID] = " & .SalesOrderLineID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID

            End With

        Catch ex As Exception
            ' Same fallback as the insert builder: the caller receives and may execute the
            ' LogCriticalError call.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    '*******************************************************************************************************************************************************
    ' GetSQL_Delete_WMS_PalletLoadLine: This function returns the SQL query that deletes a WMS_PalletLoadLine.
    '*******************************************************************************************************************************************************
    Public Shared Function GetSQL_Delete_WMS_PalletLoadLine(ByVal lPalletLoadLineID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            ' SQL Server accepts DELETE without FROM; ID 57 gives DELETE [WMS_PalletLoadLine]
            ' WHERE [ID] = 57, and an ID with no row deletes nothing.
            sSQL = " DELETE [WMS_PalletLoadLine] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & lPalletLoadLineID

        Catch ex As Exception
            ' On failure, SaveLines passes this LogCriticalError text to ExecTransaction in place
            ' of the delete.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    '*******************************************************************************************************************************************************
    ' GetSQL_WMS_PalletLoadLine: This function returns the SQL string, in order to return dataset for WMS_PalletLoadLine.
    '*******************************************************************************************************************************************************
    Public Shared Function GetSQL_WMS_PalletLoadLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            ' The LEFT JOINs keep lines whose sales order line or package row is missing and
            ' return SalesOrderID and PalletNo as NULL, which Populate_WMS_PalletLoadLine allows
            ' for.
            sSQL = " SELECT "
            sSQL += "  [WMS_PalletLoadLine].[ID] "
            sSQL += ", [WMS_PalletLoadLine].[PalletLoadID] "
            sSQL += ", [WMS_PalletLoadLine].[PackageID] "
            sSQL += ", [WMS_PalletLoadLine].[SalesOrderLineID] "
            sSQL += ", SalesOrderLine.SalesOrderID "
            sSQL += ", WMS_Package.PalletNo "
            sSQL += " FROM [WMS_PalletLoadLine] "
            sSQL += " LEFT JOIN SalesOrderLine ON SalesOrderLine.ID = [WMS_PalletLoadLine].SalesOrderLineID "
            sSQL += " LEFT JOIN WMS_Package ON WMS_Package.ID = WMS_PalletLoadLine.PackageID "
            ' sCondition is appended verbatim, so it must carry its own leading space and keyword,
            ' such as " WHERE [WMS_PalletLoadLine].[ID] = 5". Column names need the table prefix
            ' because ID also exists in the joined tables.
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    '*******************************************************************************************************************************************************
    ' GetWMS_PalletLoadLine: This function overload returns a single WMS_PalletLoadLine, according to the provided ID.
    '*******************************************************************************************************************************************************
    Public Shared Function GetWMS_PalletLoadLine(ByVal lWMS_PalletLoadLineID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_PalletLoadLine
        Dim typReturn As New cls_WMS_PalletLoadLine

        Try
            ' The ID is turned into a WHERE clause, and the work is delegated to the string
            ' overload, which handles the query and the mapping.
            typReturn = GetWMS_PalletLoadLine(" WHERE [WMS_PalletLoadLine].[ID] = " & lWMS_PalletLoadLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    '*******************************************************************************************************************************************************
    ' GetWMS_PalletLoadLine: This function overload returns a single WMS_PalletLoadLine, according to the provided WHERE clause.
    '*******************************************************************************************************************************************************
    Public Shared Function GetWMS_PalletLoadLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_PalletLoadLine
        Dim typReturn As New cls_WMS_PalletLoadLine

        Try
            Dim sSQL As String = ""
            Dim dtsTemp As DataSet
            ' Starting with an empty DataView, which has no table, means a failed query reaches
            ' Populate_WMS_PalletLoadLine as a view without a table; Populate then reports the
            ' connector's error and returns a default object.
            Dim dtvLines As New DataView

            sSQL = GetSQL_WMS_PalletLoadLine(typConnection, sSearchClause)

            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only the Error result skips building the view. An empty result still gives a
            ' zero-row view, and Populate then returns a default object without reporting
            ' anything.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsTemp) <> DBConnector.TrueFalseErrorType.Error Then
                dtvLines = New DataView(dtsTemp.Tables(0))
            End If

            ' When the clause matches several rows, only the first row (iRow 0) is mapped.
            typReturn = Populate_WMS_PalletLoadLine(dtvLines, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    '*******************************************************************************************************************************************************
    ' GetPalletLoadLines: This function returns a List of cls_WMS_PalletLoadLine for a selected WMS_PalletLoad.
    '*******************************************************************************************************************************************************
    Public Shared Function GetPalletLoadLines(ByVal lPalletLoadID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_PalletLoadLine)
        Dim typReturn As New List(Of cls_WMS_PalletLoadLine)

        Try
            ' These rows come from the grid's stored query, not from GetSQL_WMS_PalletLoadLine, so
            ' that query must return the six columns Populate reads; a missing column makes
            ' Populate report the error and return a partly filled object, which is still added.
            Dim dtvGridView As DataView = GetPalletLoadLinesView(lPalletLoadID, typConnection)

            ' A Nothing view, the result of a failed query, leaves the list empty; a zero-row view
            ' does the same.
            If Not dtvGridView Is Nothing AndAlso Not dtvGridView.Table Is Nothing Then
                Dim typWMS_PalletLoadLine As cls_WMS_PalletLoadLine
                For i As Integer = 0 To dtvGridView.Count - 1
                    typWMS_PalletLoadLine = Populate_WMS_PalletLoadLine(dtvGridView, typConnection, i)
                    typReturn.Add(typWMS_PalletLoadLine)
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    '*******************************************************************************************************************************************************
    ' GetPalletLoadLinesView: This function returns a DataView with the Lines of the selected WMS_PalletLoad.
    '*******************************************************************************************************************************************************
    Public Shared Function GetPalletLoadLinesView(ByVal lPalletLoadID As Long, ByVal typConnection As clsConnectionVars) As DataView
        Try
            Dim sSQL As String = ""
            ' The statement text is stored with the grid definition named grdPalletLoadProducts
            ' and is fetched through clsGridInfo, so changing that stored text changes what this
            ' method returns.
            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL("grdPalletLoadProducts"), typConnection).SQL_Statement
            ' The placeholders are replaced as plain text. With load 12, for example,
            ' %PalletLoadID% becomes 12, and the current language ID goes into %LangID%.
            sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
            sSQL = sSQL.Replace("%PalletLoadID%", lPalletLoadID)

            Dim dtsTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim iReply As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)

            ' An empty result still returns a zero-row view; only the Error result is reported and
            ' gives Nothing.
            If Not iReply = DBConnector.TrueFalseErrorType.Error Then
                Return New DataView(dtsTemp.Tables(0))
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

            Return Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Callers must check for Nothing, as GetPalletLoadLines does, before reading the view.
            Return Nothing
        End Try
    End Function

End Class
