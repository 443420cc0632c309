Imports DevExpress.XtraGrid

''' <summary>
''' The suite's grid over database rows, on the DevExpress grid: InitialiseGrid reads the named
''' grid's columns (GridInfo) and query (SQL_Statements) into its main view; RefreshData runs the
''' query with SQLVariables filled in.
''' </summary>
Public Class XtraDBGrid
    Inherits GridControl

    Private ReadOnly _menu As New GridMenu
    Private _def As GridDefinition
    Private _dbcConnector As DBConnector.iDatabaseInterface
    Private _chlHandler As CentralHandlerLibrary.Handler

    Public Property GridColumnInfo As GridColumnInfo()
    Public ReadOnly Property SQLVariables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property QueryObject As iQueryGeneration
    Public Property FieldCalculationObject As Object
    Public Property GetDataTime As Decimal
    Public Property GetLastKey As Keys
    Public Property HeaderForeColor As Color = SystemColors.ControlText
    Public Property NextControl As Control
    Public Property PreviousControl As Control
    Public Property ShowTopRow As Long
    Public Property SelectFullRow As Boolean

    ''' <summary>The main view is an XtraDBGridView from the start, as callers take it before InitialiseGrid.</summary>
    Public Sub New()
        ContextMenuStrip = _menu.Menu
        MainView = New XtraDBGridView(Me)
    End Sub

    ''' <summary>The names of the context menu's items.</summary>
    Public ReadOnly Property MenuNames As List(Of String)
        Get
            Return _menu.Names
        End Get
    End Property

    Public Sub SetMenuVisible(sMenuName As String, bVisible As Boolean)
        _menu.SetVisible(sMenuName, bVisible)
    End Sub

    ''' <summary>The row of the data view the main view has focused (-1 when none).</summary>
    Public ReadOnly Property CurrentRowIndex As Integer
        Get
            Dim gv = TryCast(MainView, Views.Grid.GridView)
            Return If(gv Is Nothing, -1, gv.FocusedRowHandle)
        End Get
    End Property

    ''' <summary>Reads the grid sGridReference's definition and builds the main view's columns from it.</summary>
    Public Function InitialiseGrid(sGridReference As String, dbcConnector As DBConnector.iDatabaseInterface, chlHandler As CentralHandlerLibrary.Handler) As Boolean
        Try
            _dbcConnector = dbcConnector
            _chlHandler = chlHandler
            _def = GridDefinition.Load(sGridReference, dbcConnector, chlHandler)
            If _def Is Nothing Then Return False
            GridColumnInfo = _def.Columns
            If MainView Is Nothing Then MainView = New XtraDBGridView(Me)
            Dim view = TryCast(MainView, Views.Base.ColumnView)
            If view Is Nothing Then Return True
            view.Columns.Clear()
            Dim iVisible = 0
            For Each info In _def.Columns
                Dim col As New Columns.GridColumn With {.FieldName = info.DBFieldName, .Name = "col" & info.DBFieldName, .Caption = info.HeaderText, .Width = info.ColWidth, .Visible = info.ColWidth > 0}
                col.VisibleIndex = If(col.Visible, iVisible, -1)
                If col.Visible Then iVisible += 1
                col.DisplayFormat.FormatString = info.Format
                col.AppearanceCell.TextOptions.HAlignment = If(info.Alignment = HorizontalAlignment.Right, DevExpress.Utils.HorzAlignment.Far, If(info.Alignment = HorizontalAlignment.Center, DevExpress.Utils.HorzAlignment.Center, DevExpress.Utils.HorzAlignment.Near))
                view.Columns.Add(col)
            Next
            Return True
        Catch ex As Exception
            chlHandler?.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>Runs the grid's query again and shows its rows; bKeepPosition refocuses the row that had focus.</summary>
    Public Function RefreshData(Optional bKeepPosition As Boolean = True) As Boolean
        If _def Is Nothing Then Return False
        Try
            Dim iRow = CurrentRowIndex
            Dim dv = _def.GetData(SQLVariables, _dbcConnector, _chlHandler)
            If dv Is Nothing Then Return False
            DataSource = dv
            Dim gv = TryCast(MainView, Views.Grid.GridView)
            If gv IsNot Nothing Then gv.FocusedRowHandle = If(bKeepPosition AndAlso iRow >= 0 AndAlso iRow < dv.Count, iRow, If(dv.Count > 0, 0, -1))
            Return True
        Catch ex As Exception
            _chlHandler?.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
End Class

''' <summary>The table view of an XtraDBGrid.</summary>
Public Class XtraDBGridView
    Inherits Views.Grid.GridView
    Public Sub New()
    End Sub
    Public Sub New(grid As GridControl)
        MyBase.New(grid)
    End Sub
End Class

''' <summary>Sizes a view's visible columns to their content.</summary>
Public NotInheritable Class clsGridInitialisation
    Private Sub New()
    End Sub

    ''' <summary>Gives each visible column the width of its widest text (caption or cell).</summary>
    Public Shared Sub SetAutoResize(gdvView As Views.Grid.GridView)
        gdvView.BestFitColumns()
    End Sub
End Class

''' <summary>
''' A tick box in the header of a view's column of ticks, for ticking or clearing the column in every
''' row. The column sFieldName (when the view has it) takes a check editor, so its cells show tick
''' boxes; the header box itself is not drawn.
''' </summary>
Public Class clsCheckBoxInHeader

    Public Sub New(view As Views.Grid.GridView, sFieldName As String, oCheckedValue As Object)
        Dim gclColumn As Columns.GridColumn = view.Columns(sFieldName)
        If gclColumn IsNot Nothing AndAlso gclColumn.ColumnEdit Is Nothing Then gclColumn.ColumnEdit = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    End Sub
End Class
