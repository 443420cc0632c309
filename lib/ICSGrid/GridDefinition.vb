''' <summary>One column of a grid as the GridInfo table defines it.</summary>
Public Class GridColumnInfo
    ''' <summary>
    ''' Load fills each field from the GridInfo column of the same name, except IsReadOnly
    ''' (ReadonlyFlag) and IsDefaultSearch (Search_IsDefault).
    ''' </summary>
    Public DBFieldName As String = ""
    Public HeaderText As String = ""
    Public Format As String = ""
    Public Position As Integer
    Public ColWidth As Integer
    ''' <summary>
    ''' Stored as a number and cast, so 0 gives Left, 1 Right and 2 Center.
    ''' </summary>
    Public Alignment As HorizontalAlignment
    ''' <summary>
    ''' The flags are stored as numbers, and any value other than 0 reads as True.
    ''' </summary>
    Public IsWideColumn As Boolean
    Public IsReadOnly As Boolean
    Public IsDefaultSearch As Boolean
End Class

''' <summary>
''' A named grid's definition: its columns (GridInfo rows of that Name, in Position order) and its
''' query (the SQL_Statements row of that Name), with %Name% placeholders filled from variables.
''' </summary>
Friend Class GridDefinition
    ''' <summary>
    ''' Name keys both lookups in Load, and BuildSQL and GetData reuse it as the derived-table alias
    ''' and the result table's name.
    ''' </summary>
    Public Name As String = ""
    Public SQL As String = ""
    Public OrderBy As String = ""
    ''' <summary>
    ''' Starts as an empty array, so Columns is never Nothing even when GridInfo has no rows.
    ''' </summary>
    Public Columns As GridColumnInfo() = {}

    ''' <summary>Reads the definition; Nothing after reporting the error when the database fails.</summary>
    Public Shared Function Load(sName As String, dbcConnector As DBConnector.iDatabaseInterface, chlHandler As CentralHandlerLibrary.Handler) As GridDefinition
        Dim typDefinition As New GridDefinition With {.Name = sName}
        ' The column query runs only when the SQL query succeeded, so the one Nothing check below
        ' covers a failure of either query and reports the connector's kept exception.
        Dim dtsSQL = dbcConnector.GetDataSet("SELECT [SQL_Statement], [Order_By] FROM [SQL_Statements] WHERE [Name] = @Name", New Hashtable From {{"@Name", sName}})
        Dim dtsCols = If(dtsSQL Is Nothing, Nothing, dbcConnector.GetDataSet("SELECT * FROM [GridInfo] WHERE [Name] = @Name ORDER BY [Position]", New Hashtable From {{"@Name", sName}}))
        If dtsCols Is Nothing Then
            chlHandler?.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return Nothing
        End If
        ' A missing SQL_Statements row is not treated as an error here: SQL stays empty and
        ' GetData reports it later.
        If dtsSQL.Tables.Count > 0 AndAlso dtsSQL.Tables(0).Rows.Count > 0 Then
            typDefinition.SQL = dtsSQL.Tables(0).Rows(0)("SQL_Statement").ToString
            ' Trimmed so BuildSQL's empty check and its ORDER BY prefix test see no surrounding
            ' spaces.
            typDefinition.OrderBy = dtsSQL.Tables(0).Rows(0)("Order_By").ToString.Trim
        End If
        Dim lstColumns As New List(Of GridColumnInfo)
        If dtsCols.Tables.Count > 0 Then
            Dim dtbColumns = dtsCols.Tables(0)
            For Each rowColumn As DataRow In dtbColumns.Rows
                ' DBFieldName and HeaderText are read without the Field guard, so GridInfo must
                ' have those columns; the rows already arrive in Position order from the query.
                lstColumns.Add(New GridColumnInfo With {
                    .DBFieldName = rowColumn("DBFieldName").ToString,
                    .HeaderText = rowColumn("HeaderText").ToString,
                    .Format = Field(rowColumn, "Format", ""),
                    .Position = CInt(Field(rowColumn, "Position", 0)),
                    .ColWidth = CInt(Field(rowColumn, "ColWidth", 0)),
                    .Alignment = CType(CInt(Field(rowColumn, "Alignment", 0)), HorizontalAlignment),
                    .IsWideColumn = CInt(Field(rowColumn, "IsWideColumn", 0)) <> 0,
                    .IsReadOnly = CInt(Field(rowColumn, "ReadonlyFlag", 0)) <> 0,
                    .IsDefaultSearch = CInt(Field(rowColumn, "Search_IsDefault", 0)) <> 0})
            Next
        End If
        typDefinition.Columns = lstColumns.ToArray
        Return typDefinition
    End Function

    Private Shared Function Field(row As DataRow, sColumn As String, oDefault As Object) As Object
        ' Falls back to the default both when the table lacks the column and when the value is
        ' DBNull; for example, a GridInfo without ColWidth gives 0.
        If Not row.Table.Columns.Contains(sColumn) OrElse row(sColumn) Is DBNull.Value Then Return oDefault
        Return row(sColumn)
    End Function

    ''' <summary>The query with each variable's placeholder replaced and the ORDER BY added.</summary>
    Public Function BuildSQL(vars As Dictionary(Of String, String), Optional sWhere As String = "") As String
        Dim sSQL = SQL
        For Each kvpVariable In vars
            ' Each key is replaced literally and case-insensitively, so a key "%Client%" with
            ' value "12" turns "WHERE ID = %Client%" into "WHERE ID = 12".
            sSQL = Microsoft.VisualBasic.Strings.Replace(sSQL, kvpVariable.Key, kvpVariable.Value, Compare:=CompareMethod.Text)
        Next
        ' With a filter, the query becomes a derived table, so sWhere names the result's columns;
        ' Name "Orders" and "Qty > 0" give SELECT * FROM (…) AS [Orders] WHERE Qty > 0.
        If sWhere.Trim <> "" Then sSQL = "SELECT * FROM (" & sSQL & ") AS [" & Name & "] WHERE " & sWhere
        If OrderBy <> "" Then
            ' Appended after the wrapping, so it sorts the outer select; "Date DESC" gets " ORDER
            ' BY Date DESC", and "ORDER BY Date" keeps its own keyword.
            sSQL &= If(OrderBy.StartsWith("ORDER BY", StringComparison.OrdinalIgnoreCase), " ", " ORDER BY ") & OrderBy
        End If
        Return sSQL
    End Function

    ''' <summary>Runs the query; the rows come back as a view of a table named after the grid.</summary>
    Public Function GetData(vars As Dictionary(Of String, String), dbcConnector As DBConnector.iDatabaseInterface, chlHandler As CentralHandlerLibrary.Handler, Optional sWhere As String = "") As DataView
        ' An empty statement is reported with the grid's name instead of being sent to the
        ' database.
        If SQL.Trim = "" Then
            chlHandler?.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "Grid " & Name & " has no SQL statement.", MsgBoxStyle.Critical)
            Return Nothing
        End If
        ' The built text is sent without a parameter table, because the values already sit in it
        ' through Replace.
        Dim dtsData = dbcConnector.GetDataSet(BuildSQL(vars, sWhere))
        If dtsData Is Nothing OrElse dtsData.Tables.Count = 0 Then
            chlHandler?.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return Nothing
        End If
        ' The table is renamed so that the view's table carries the grid's name.
        dtsData.Tables(0).TableName = Name
        Return dtsData.Tables(0).DefaultView
    End Function
End Class

''' <summary>The named items of a grid's context menu.</summary>
Friend Class GridMenu
    Public ReadOnly Menu As New ContextMenuStrip

    ''' <summary>
    ''' Built anew on each read from the top-level items only; items without a Name are left out.
    ''' </summary>
    Public ReadOnly Property Names As List(Of String)
        Get
            Dim lstNames As New List(Of String)
            For Each tsiItem As ToolStripItem In Menu.Items
                If tsiItem.Name <> "" Then lstNames.Add(tsiItem.Name)
            Next
            Return lstNames
        End Get
    End Property

    Public Sub SetVisible(sName As String, bVisible As Boolean)
        For Each tsiItem As ToolStripItem In Menu.Items
            ' Every item whose name matches, ignoring case, is set, and an unknown name changes
            ' nothing.
            If String.Equals(tsiItem.Name, sName, StringComparison.OrdinalIgnoreCase) Then tsiItem.Visible = bVisible
        Next
    End Sub
End Class
