''' <summary>The suite's standard data grid: columns found by mapping name, and a named context menu.</summary>
Public Class StdGrid
    Inherits DataGrid

    Friend ReadOnly GridMenu As New GridMenu

    Public Sub New()
        ContextMenuStrip = GridMenu.Menu
    End Sub

    ''' <summary>The position of the column mapped to sMappingName in the first table style; -1 when there is none.</summary>
    Public Function ColIndex(sMappingName As String) As Integer
        If TableStyles.Count = 0 Then Return -1
        Dim gcs = TableStyles(0).GridColumnStyles
        For i = 0 To gcs.Count - 1
            If String.Equals(gcs(i).MappingName, sMappingName, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The number of columns of the first table style.</summary>
    Public ReadOnly Property Columns_Count As Integer
        Get
            If TableStyles.Count = 0 Then Return 0
            Return TableStyles(0).GridColumnStyles.Count
        End Get
    End Property

    ''' <summary>The number of rows the grid shows.</summary>
    Public ReadOnly Property Rows_Count As Integer
        Get
            If DataSource Is Nothing Then Return 0
            If BindingContext IsNot Nothing Then
                Return BindingContext(DataSource, DataMember).Count
            End If
            Dim lst = TryCast(DataSource, IList)
            If TypeOf DataSource Is DataTable Then lst = CType(DataSource, DataTable).DefaultView
            If TypeOf DataSource Is DataSet Then
                Dim dts = CType(DataSource, DataSet)
                Dim sTable = If(DataMember <> "", DataMember, If(dts.Tables.Count > 0, dts.Tables(0).TableName, ""))
                If dts.Tables.Contains(sTable) Then lst = dts.Tables(sTable).DefaultView
            End If
            Return If(lst Is Nothing, 0, lst.Count)
        End Get
    End Property

    ''' <summary>Unselects every row.</summary>
    Public Sub ClearSelections()
        ResetSelection()
    End Sub

    ''' <summary>The names of the context menu's items.</summary>
    Public ReadOnly Property MenuNames As List(Of String)
        Get
            Return GridMenu.Names
        End Get
    End Property

    Public Sub SetMenuVisible(sMenuName As String, bVisible As Boolean)
        GridMenu.SetVisible(sMenuName, bVisible)
    End Sub

    ''' <summary>Adds an item to the context menu; sMenuKey is the menu (screen) the item opens.</summary>
    Public Sub AddNewMenu(sCaption As String, sName As String, sMenuKey As String, bVisible As Boolean, ehClick As EventHandler)
        Dim itm As New ToolStripMenuItem(sCaption) With {.Name = sName, .Tag = sMenuKey, .Visible = bVisible}
        AddHandler itm.Click, ehClick
        GridMenu.Menu.Items.Add(itm)
    End Sub
End Class

''' <summary>
''' A standard grid bound to database rows: InitialiseGrid reads the named grid's columns (GridInfo)
''' and query (SQL_Statements); RefreshData runs the query with SQLVariables filled in. Rows can be
''' coloured by the value of ColourField.
''' </summary>
Public Class DBGrid
    Inherits StdGrid

    Private _def As GridDefinition
    Private _dbcConnector As DBConnector.iDatabaseInterface
    Private _chlHandler As CentralHandlerLibrary.Handler
    Private ReadOnly _colours As New Dictionary(Of String, Color)(StringComparer.OrdinalIgnoreCase)

    Public Property GridColumnInfo As GridColumnInfo()
    Public ReadOnly Property SQLVariables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property ColourRows As Boolean
    Public Property ColourField As String = ""
    ''' <summary>A condition on the query's columns that RefreshData narrows the rows by (empty: all rows).</summary>
    Public Property QueryWhere As String = ""

    ''' <summary>Reads the grid sGridReference's definition and builds its columns (a table style mapped to that name).</summary>
    Public Function InitialiseGrid(sGridReference As String, dbcConnector As DBConnector.iDatabaseInterface, chlHandler As CentralHandlerLibrary.Handler) As Boolean
        Try
            _dbcConnector = dbcConnector
            _chlHandler = chlHandler
            _def = GridDefinition.Load(sGridReference, dbcConnector, chlHandler)
            If _def Is Nothing Then Return False
            GridColumnInfo = _def.Columns
            Dim ts As New DataGridTableStyle With {.MappingName = sGridReference}
            For Each info In _def.Columns
                ts.GridColumnStyles.Add(New DataGridTextColumn With {
                    .MappingName = info.DBFieldName, .HeaderText = info.HeaderText, .Width = info.ColWidth,
                    .Alignment = info.Alignment, .Format = info.Format, .ReadOnly = info.IsReadOnly, .NullText = ""})
            Next
            TableStyles.Clear()
            TableStyles.Add(ts)
            Return True
        Catch ex As Exception
            chlHandler?.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>Runs the grid's query again and shows its rows.</summary>
    Public Function RefreshData() As Boolean
        If _def Is Nothing Then Return False
        Try
            Dim dv = _def.GetData(SQLVariables, _dbcConnector, _chlHandler, QueryWhere)
            If dv Is Nothing Then Return False
            DataSource = dv
            Return True
        Catch ex As Exception
            _chlHandler?.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>The indexes of the selected rows.</summary>
    Public ReadOnly Property SelectedRows As List(Of Integer)
        Get
            Dim lst As New List(Of Integer)
            For i = 0 To Rows_Count - 1
                If IsSelected(i) Then lst.Add(i)
            Next
            Return lst
        End Get
    End Property

    ''' <summary>Rows whose ColourField holds sValue are painted sColour (a colour name, #RRGGBB or an ARGB number).</summary>
    Public Sub SetColourValues(sValue As String, sColour As String)
        _colours(sValue) = ToColour(sColour)
    End Sub

    Private Shared Function ToColour(sColour As String) As Color
        Dim iArgb As Integer
        If Integer.TryParse(sColour, iArgb) Then Return Color.FromArgb(iArgb)
        Return ColorTranslator.FromHtml(sColour)
    End Function

    ''' <summary>The colour of row rowNum by its ColourField value; Empty when it has none.</summary>
    Friend Function RowColour(source As CurrencyManager, rowNum As Integer) As Color
        If Not ColourRows OrElse ColourField = "" OrElse _colours.Count = 0 Then Return Color.Empty
        Dim drv = TryCast(source.List(rowNum), DataRowView)
        If drv Is Nothing OrElse Not drv.DataView.Table.Columns.Contains(ColourField) Then Return Color.Empty
        Dim clr As Color
        If _colours.TryGetValue(drv(ColourField).ToString, clr) Then Return clr
        Return Color.Empty
    End Function
End Class
