''' <summary>One column of a grid as the GridInfo table defines it.</summary>
Public Class GridColumnInfo
    Public DBFieldName As String = ""
    Public HeaderText As String = ""
    Public Format As String = ""
    Public Position As Integer
    Public ColWidth As Integer
    Public Alignment As HorizontalAlignment
    Public IsWideColumn As Boolean
    Public IsReadOnly As Boolean
    Public IsDefaultSearch As Boolean
End Class

''' <summary>
''' A named grid's definition: its columns (GridInfo rows of that Name, in Position order) and its
''' query (the SQL_Statements row of that Name), with %Name% placeholders filled from variables.
''' </summary>
Friend Class GridDefinition
    Public Name As String = ""
    Public SQL As String = ""
    Public OrderBy As String = ""
    Public Columns As GridColumnInfo() = {}

    ''' <summary>Reads the definition; Nothing after reporting the error when the database fails.</summary>
    Public Shared Function Load(sName As String, dbcConnector As DBConnector.iDatabaseInterface, chlHandler As CentralHandlerLibrary.Handler) As GridDefinition
        Dim def As New GridDefinition With {.Name = sName}
        Dim dtsSQL = dbcConnector.GetDataSet("SELECT [SQL_Statement], [Order_By] FROM [SQL_Statements] WHERE [Name] = " & dbcConnector.Str2SQL(sName))
        Dim dtsCols = If(dtsSQL Is Nothing, Nothing, dbcConnector.GetDataSet("SELECT * FROM [GridInfo] WHERE [Name] = " & dbcConnector.Str2SQL(sName) & " ORDER BY [Position]"))
        If dtsCols Is Nothing Then
            chlHandler?.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return Nothing
        End If
        If dtsSQL.Tables.Count > 0 AndAlso dtsSQL.Tables(0).Rows.Count > 0 Then
            def.SQL = dtsSQL.Tables(0).Rows(0)("SQL_Statement").ToString
            def.OrderBy = dtsSQL.Tables(0).Rows(0)("Order_By").ToString.Trim
        End If
        Dim cols As New List(Of GridColumnInfo)
        If dtsCols.Tables.Count > 0 Then
            Dim tbl = dtsCols.Tables(0)
            For Each row As DataRow In tbl.Rows
                cols.Add(New GridColumnInfo With {
                    .DBFieldName = row("DBFieldName").ToString,
                    .HeaderText = row("HeaderText").ToString,
                    .Format = Field(row, "Format", ""),
                    .Position = CInt(Field(row, "Position", 0)),
                    .ColWidth = CInt(Field(row, "ColWidth", 0)),
                    .Alignment = CType(CInt(Field(row, "Alignment", 0)), HorizontalAlignment),
                    .IsWideColumn = CInt(Field(row, "IsWideColumn", 0)) <> 0,
                    .IsReadOnly = CInt(Field(row, "ReadonlyFlag", 0)) <> 0,
                    .IsDefaultSearch = CInt(Field(row, "Search_IsDefault", 0)) <> 0})
            Next
        End If
        def.Columns = cols.ToArray
        Return def
    End Function

    Private Shared Function Field(row As DataRow, sColumn As String, oDefault As Object) As Object
        If Not row.Table.Columns.Contains(sColumn) OrElse row(sColumn) Is DBNull.Value Then Return oDefault
        Return row(sColumn)
    End Function

    ''' <summary>The query with each variable's placeholder replaced and the ORDER BY added.</summary>
    Public Function BuildSQL(vars As Dictionary(Of String, String), Optional sWhere As String = "") As String
        Dim sSQL = SQL
        For Each kv In vars
            sSQL = Microsoft.VisualBasic.Strings.Replace(sSQL, kv.Key, kv.Value, Compare:=CompareMethod.Text)
        Next
        If sWhere.Trim <> "" Then sSQL = "SELECT * FROM (" & sSQL & ") AS [" & Name & "] WHERE " & sWhere
        If OrderBy <> "" Then
            sSQL &= If(OrderBy.StartsWith("ORDER BY", StringComparison.OrdinalIgnoreCase), " ", " ORDER BY ") & OrderBy
        End If
        Return sSQL
    End Function

    ''' <summary>Runs the query; the rows come back as a view of a table named after the grid.</summary>
    Public Function GetData(vars As Dictionary(Of String, String), dbcConnector As DBConnector.iDatabaseInterface, chlHandler As CentralHandlerLibrary.Handler, Optional sWhere As String = "") As DataView
        If SQL.Trim = "" Then
            chlHandler?.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "Grid " & Name & " has no SQL statement.", MsgBoxStyle.Critical)
            Return Nothing
        End If
        Dim dts = dbcConnector.GetDataSet(BuildSQL(vars, sWhere))
        If dts Is Nothing OrElse dts.Tables.Count = 0 Then
            chlHandler?.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return Nothing
        End If
        dts.Tables(0).TableName = Name
        Return dts.Tables(0).DefaultView
    End Function
End Class

''' <summary>The named items of a grid's context menu.</summary>
Friend Class GridMenu
    Public ReadOnly Menu As New ContextMenuStrip

    Public ReadOnly Property Names As List(Of String)
        Get
            Dim lst As New List(Of String)
            For Each itm As ToolStripItem In Menu.Items
                If itm.Name <> "" Then lst.Add(itm.Name)
            Next
            Return lst
        End Get
    End Property

    Public Sub SetVisible(sName As String, bVisible As Boolean)
        For Each itm As ToolStripItem In Menu.Items
            If String.Equals(itm.Name, sName, StringComparison.OrdinalIgnoreCase) Then itm.Visible = bVisible
        Next
    End Sub
End Class
