' Maps rows of the DWZ_Report_Column table to cls_DWZ_Report_Column objects and writes them back
' through the connector held in clsConnectionVars. Reads go from a WHERE clause through
' GetSQL_DWZ_Report_Column and GetDataSet into Populate_DWZ_Report_Column, one row per object.
' Single writes run in their own transaction: Begin, ExecTransaction and then Commit, with a
' rollback if any step fails. InsertDWZ_Report_Column_List saves a report's whole column set by
' marking every row inactive, reactivating or inserting each listed column, and then deleting what
' is still inactive. Failures go to chlHandler.Err_Handler, and callers get a default value rather
' than an exception.
Imports DBConnector

Public Class clsDWZ_Report_Column
    ''' <summary>
    ''' Fills one object from row iRow of the first table. When the dataset check gives True or
    ''' Error, the freshly created object is returned with its default values.
    ''' </summary>
    Public Shared Function Populate_DWZ_Report_Column(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_DWZ_Report_Column
        Dim typDWZ_Report_Column As New cls_DWZ_Report_Column
        Try
            ' Only the False outcome of the emptiness check, meaning rows are present, leads to
            ' reading a row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Column names here must match the select list in GetSQL_DWZ_Report_Column; a
                    ' missing column makes Item throw, which the Catch below reports.
                    With dtsDataset.Tables(0).Rows(iRow)
                        typDWZ_Report_Column.ID = .Item("ID")
                        typDWZ_Report_Column.DWZReportID = .Item("DWZReportID")
                        ' ToString turns a DBNull text value into an empty string. The non-text
                        ' fields are assigned directly, so a DBNull in one of them fails the
                        ' conversion and ends up in the Catch.
                        typDWZ_Report_Column.ColumnName = .Item("ColumnName").ToString
                        typDWZ_Report_Column.AbsoluteIndex = .Item("AbsoluteIndex")
                        typDWZ_Report_Column.VisibleIndex = .Item("VisibleIndex")
                        typDWZ_Report_Column.ColumnTypeName = .Item("ColumnTypeName").ToString
                        typDWZ_Report_Column.FormatString = .Item("FormatString").ToString
                        typDWZ_Report_Column.GroupIndex = .Item("GroupIndex")
                        typDWZ_Report_Column.HeaderDisplayFormat = .Item("HeaderDisplayFormat").ToString
                        typDWZ_Report_Column.HeaderSummaryType = .Item("HeaderSummaryType")
                        typDWZ_Report_Column.HeaderFormat = .Item("HeaderFormat").ToString
                        typDWZ_Report_Column.FooterName = .Item("FooterName").ToString
                        typDWZ_Report_Column.FooterSummaryType = .Item("FooterSummaryType")
                        typDWZ_Report_Column.FooterFormat = .Item("FooterFormat").ToString
                        typDWZ_Report_Column.Active = .Item("Active")
                        typDWZ_Report_Column.ColumnWidth = .Item("ColumnWidth")
                        typDWZ_Report_Column.ColumnSummaryType = .Item("ColumnSummaryType")
                        typDWZ_Report_Column.ColumnSummaryFormat = .Item("ColumnSummaryFormat").ToString
                        typDWZ_Report_Column.Sortorder = .Item("Sortorder")
                    End With
            End Select
        Catch ex As Exception
            ' After an exception the object is returned as far as it was filled, because the
            ' fields are set one by one above.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDWZ_Report_Column
    End Function
    ''' <summary>
    ''' Returns True only when both the UPDATE and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateDWZ_Report_Column(ByVal typDWZ_Report_Column As DBStructure.cls_DWZ_Report_Column, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolOK As Boolean = False
        Try
            Dim strSQL As String = ""
            ' The transaction holds a single statement, so a commit failure rolls back the whole
            ' update of this one row.
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_DWZ_Report_Column(typDWZ_Report_Column, typConnection)
            bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bolOK = True Then
                bolOK = typConnection.dbcConnector.CommitTransaction()
            End If
            ' Also reached when the commit itself returns False, so the rollback covers both
            ' failure points.
            If bolOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolOK
    End Function
    ''' <summary>
    ''' Replaces the stored column set of typDWZReport with its DWZReportColumns and changes those
    ''' items in place (DWZReportID, Active, ID). Example: stored columns A and B with a new list of
    ''' A and C. All rows are set inactive, A is found inactive and updated back to active, C has no
    ''' match and is inserted, and the final delete removes B.
    ''' </summary>
    Public Shared Function InsertDWZ_Report_Column_List(ByVal typDWZReport As cls_DWZ_Report, ByVal typConnection As clsConnectionVars)
        Dim bolOK As Boolean
        Dim bolColumnsOK As Boolean = True
        Try
            Dim strSQL As String = ""
            Dim dts As DataSet
            'Deactivate DWZ_Report_Columns belonging to typDWZReport
            strSQL = ""
            ' This must run before the loop, because the lookup below only matches rows with
            ' Active = 0.
            strSQL = "UPDATE DWZ_Report_Column Set Active = 0 WHERE "
            strSQL &= " DWZReportID = " & typDWZReport.ID
            bolOK = typConnection.dbcConnector.ExecSQL(strSQL)
            For Each item In typDWZReport.DWZReportColumns
                ' Set the ref to the parent
                If item.ColumnName.Trim <> "" Then
                    item.DWZReportID = typDWZReport.ID
                    item.Active = YesNoType.Yes
                    ' ID is reset so that a value held in memory is never used. Only a match found
                    ' in the table decides between update and insert.
                    item.ID = 0
                    ' Because a matched row is reactivated by its update, a second list item with
                    ' the same name finds no inactive row and is inserted as a new row.
                    strSQL = "SELECT ID from DWZ_Report_Column WHERE "
                    strSQL &= " DWZReportID = " & typDWZReport.ID
                    strSQL &= " AND ColumnName = " & typConnection.dbcConnector.Str2SQL(item.ColumnName)
                    strSQL &= " AND Active = 0 "
                    dts = typConnection.dbcConnector.GetDataSet(strSQL)
                    If typConnection.dbcConnector.DatasetIsEmpty(dts) = TrueFalseErrorType.False Then
                        ' The > 0 test keeps ID at 0, and so chooses insert, when the stored ID is
                        ' not positive.
                        If dts.Tables(0).Rows(0).Item(0) > 0 Then
                            item.ID = dts.Tables(0).Rows(0).Item(0)
                        End If
                    End If
                    ' Update writes Active = Yes from the item, which takes the reused row out of
                    ' the final delete.
                    If item.ID > 0 Then
                        If Not UpdateDWZ_Report_Column(item, typConnection) Then bolColumnsOK = False
                    Else
                        ' The new row's ID is not read back, so an inserted item keeps ID 0 in
                        ' memory.
                        InsertDWZ_Report_Column(item, typConnection)
                    End If
                End If
            Next

            'Now Remove the non used columns
            strSQL = "DELETE from DWZ_Report_Column WHERE Active = 0 AND "
            strSQL &= " DWZReportID = " & typDWZReport.ID
            ' The return value is the result of this delete, or False when an update of a reused
            ' column failed; the delete is then skipped so that row is kept. Each column is
            ' committed in its own transaction inside Update or Insert.
            If bolColumnsOK Then
                bolOK = typConnection.dbcConnector.ExecSQL(strSQL)
            Else
                bolOK = False
            End If
        Catch ex As Exception
            bolOK = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolOK
    End Function
    ''' <summary>
    ''' Same transaction pattern as UpdateDWZ_Report_Column. The connector's stored error is cleared
    ''' after it is reported, so a later GetErrorException does not see this failure again.
    ''' </summary>
    Public Shared Function InsertDWZ_Report_Column(ByVal typDWZ_Report_Column As DBStructure.cls_DWZ_Report_Column, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolOK As Boolean = False
        Try
            Dim strSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_DWZ_Report_Column(typDWZ_Report_Column, typConnection)
            bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bolOK = True Then
                bolOK = typConnection.dbcConnector.CommitTransaction()
            End If
            If bolOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolOK
    End Function
    ''' <summary>
    ''' Builds the INSERT text only; InsertDWZ_Report_Column executes it. ID is left out of the
    ''' column list, so its value comes from the database.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DWZ_Report_Column(ByVal typDWZ_Report_Column As DBStructure.cls_DWZ_Report_Column, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typDWZ_Report_Column
                ' The 18 names in this list and the 18 values below are matched by position, so a
                ' column added to one list must be added to the other at the same place.
                strSQL = " INSERT INTO [DWZ_Report_Column] "
                strSQL += " ( "
                strSQL += "  [DWZReportID] "
                strSQL += ", [ColumnName] "
                strSQL += ", [AbsoluteIndex] "
                strSQL += ", [VisibleIndex] "
                strSQL += ", [ColumnTypeName] "
                strSQL += ", [FormatString] "
                strSQL += ", [GroupIndex] "
                strSQL += ", [HeaderDisplayFormat] "
                strSQL += ", [HeaderSummaryType] "
                strSQL += ", [HeaderFormat] "
                strSQL += ", [FooterName] "
                strSQL += ", [FooterSummaryType] "
                strSQL += ", [FooterFormat] "
                strSQL += ", [Active] "
                strSQL += ", [ColumnWidth] "
                strSQL += ", [ColumnSummaryType] "
                strSQL += ", [ColumnSummaryFormat] "
                strSQL += ", [Sortorder] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                ' Text values go through Str2SQL, while numeric and enum values are appended as
                ' they convert to text.
                strSQL &= "  " & .DWZReportID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ColumnName)
                strSQL &= ", " & .AbsoluteIndex
                strSQL &= ", " & .VisibleIndex
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ColumnTypeName)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FormatString)
                strSQL &= ", " & .GroupIndex
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.HeaderDisplayFormat)
                strSQL &= ", " & .HeaderSummaryType
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.HeaderFormat)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FooterName)
                strSQL &= ", " & .FooterSummaryType
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FooterFormat)
                strSQL &= ", " & .Active
                strSQL &= ", " & .ColumnWidth
                strSQL &= ", " & .ColumnSummaryType
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ColumnSummaryFormat)
                strSQL &= ", " & .Sortorder
                strSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives a call to the LogCriticalError procedure instead of
            ' the INSERT, so executing the result runs that procedure.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Every column except ID is overwritten, so the object must be fully filled, including
    ''' DWZReportID and Active, or the stored values are replaced with its defaults.
    ''' </summary>
    Public Shared Function GetSQL_Update_DWZ_Report_Column(ByVal typDWZ_Report_Column As DBStructure.cls_DWZ_Report_Column, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typDWZ_Report_Column
                strSQL = " UPDATE [DWZ_Report_Column] "
                strSQL += " SET "
                strSQL &= "  [DWZReportID] = " & .DWZReportID
                strSQL &= ", [ColumnName] = " & typConnection.dbcConnector.Str2SQL(.ColumnName)
                strSQL &= ", [AbsoluteIndex] = " & .AbsoluteIndex
                strSQL &= ", [VisibleIndex] = " & .VisibleIndex
                strSQL &= ", [ColumnTypeName] = " & typConnection.dbcConnector.Str2SQL(.ColumnTypeName)
                strSQL &= ", [FormatString] = " & typConnection.dbcConnector.Str2SQL(.FormatString)
                strSQL &= ", [GroupIndex] = " & .GroupIndex
                strSQL &= ", [HeaderDisplayFormat] = " & typConnection.dbcConnector.Str2SQL(.HeaderDisplayFormat)
                strSQL &= ", [HeaderSummaryType] = " & .HeaderSummaryType
                strSQL &= ", [HeaderFormat] = " & typConnection.dbcConnector.Str2SQL(.HeaderFormat)
                strSQL &= ", [FooterName] = " & typConnection.dbcConnector.Str2SQL(.FooterName)
                strSQL &= ", [FooterSummaryType] = " & .FooterSummaryType
                strSQL &= ", [FooterFormat] = " & typConnection.dbcConnector.Str2SQL(.FooterFormat)
                ' InsertDWZ_Report_Column_List depends on this assignment to move a reused row
                ' from inactive back to active.
                strSQL &= ", [Active] = " & .Active
                strSQL &= ", [ColumnWidth] = " & .ColumnWidth
                strSQL &= ", [ColumnSummaryType] = " & .ColumnSummaryType
                strSQL &= ", [ColumnSummaryFormat] = " & typConnection.dbcConnector.Str2SQL(.ColumnSummaryFormat)
                strSQL &= ", [Sortorder] = " & .Sortorder
                ' The row is chosen by ID alone, and ID itself is never changed by this statement.
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Builds a delete of one row by ID; the statement is only returned here, not executed.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DWZ_Report_Column(ByVal typDWZ_Report_Column As DBStructure.cls_DWZ_Report_Column, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [DWZ_Report_Column] "
            strSQL += " WHERE "
            strSQL &= " [ID] = " & typDWZ_Report_Column.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Selects ID plus the same 18 columns that the insert writes, which are the names
    ''' Populate_DWZ_Report_Column reads.
    ''' </summary>
    Public Shared Function GetSQL_DWZ_Report_Column(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL += "  [ID] "
            strSQL += ", [DWZReportID] "
            strSQL += ", [ColumnName] "
            strSQL += ", [AbsoluteIndex] "
            strSQL += ", [VisibleIndex] "
            strSQL += ", [ColumnTypeName] "
            strSQL += ", [FormatString] "
            strSQL += ", [GroupIndex] "
            strSQL += ", [HeaderDisplayFormat] "
            strSQL += ", [HeaderSummaryType] "
            strSQL += ", [HeaderFormat] "
            strSQL += ", [FooterName] "
            strSQL += ", [FooterSummaryType] "
            strSQL += ", [FooterFormat] "
            strSQL += ", [Active] "
            strSQL += ", [ColumnWidth] "
            strSQL += ", [ColumnSummaryType] "
            strSQL += ", [ColumnSummaryFormat] "
            strSQL += ", [Sortorder] "
            strSQL += " FROM [DWZ_Report_Column] "
            ' The condition is appended as given, so it must bring its own leading space and
            ' keyword, such as " WHERE ...". An empty string selects every row.
            strSQL += sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Builds a WHERE clause on ID and hands it to the String overload; no match gives a default
    ''' object.
    ''' </summary>
    Public Shared Function GetDWZ_Report_Column(ByVal lDWZ_Report_ColumnID As Long, ByVal typConnection As clsConnectionVars) As cls_DWZ_Report_Column
        Dim typDWZ_Report_Column As New cls_DWZ_Report_Column
        Try
            typDWZ_Report_Column = GetDWZ_Report_Column(" WHERE [ID] = " & lDWZ_Report_ColumnID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDWZ_Report_Column
    End Function
    ''' <summary>
    ''' The clause is passed through unchanged to GetSQL_DWZ_Report_Column.
    ''' </summary>
    Public Shared Function GetDWZ_Report_Column(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_DWZ_Report_Column
        Dim typDWZ_Report_Column As New cls_DWZ_Report_Column
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_DWZ_Report_Column(typConnection, sSearchClause)
            ' iRow keeps its default of 0, so when several rows match only the first one in result
            ' order is returned.
            typDWZ_Report_Column = Populate_DWZ_Report_Column(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDWZ_Report_Column
    End Function
    ''' <summary>
    ''' Returns one object per row of the first table, or an empty list when nothing matches.
    ''' </summary>
    Public Shared Function GetDWZ_Report_Column_List(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_DWZ_Report_Column)
        Dim lstDWZ_Report_Column As New List(Of cls_DWZ_Report_Column)
        Try
            Dim typDWZ_Report_Column As New cls_DWZ_Report_Column
            Dim strSQL As String = ""
            strSQL = GetSQL_DWZ_Report_Column(typConnection, sSearchClause)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' Populate_DWZ_Report_Column checks the dataset again for each row. If the dataset has
            ' no table, this access throws and the Catch returns the list as built so far.
            For iRow As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                typDWZ_Report_Column = Populate_DWZ_Report_Column(dtsDataset, typConnection, iRow)
                lstDWZ_Report_Column.Add(typDWZ_Report_Column)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstDWZ_Report_Column
    End Function
    ''' <summary>
    ''' Looks for another row with the column name sCode in any report, because the search is not
    ''' limited by DWZReportID. Example: when renaming the column with ID 7, pass lExceptID 7 so
    ''' that row does not count against itself. With the default of 0, a row is excluded only if its
    ''' ID is 0.
    ''' </summary>
    Public Shared Function IsExist_DWZ_Report_Column(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bolIsExist As Boolean = False
        Try
            Dim strSQL As String = ""
            ' The ID comparison is always added, so an lExceptID that no row has leaves every
            ' match counted.
            strSQL = GetSQL_DWZ_Report_Column(typConnection, " WHERE [ColumnName] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' A failed query is reported and counted as not existing, so callers cannot tell it
            ' apart from a free name.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only when an exception skipped the Select above, and then the result is False.
        Return bolIsExist
    End Function
End Class
