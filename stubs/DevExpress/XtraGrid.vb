' Stands in for the DevExpress WinForms suite (XtraGrid): a plain grid over a data source, only the members DBStructure calls.
Imports System.ComponentModel

Namespace XtraGrid
    ''' <summary>A grid control showing its DataSource through its MainView (painted by a DataGridView it holds).</summary>
    Partial Public Class GridControl
        Inherits UserControl
        Implements ISupportInitialize
        Private _dataSource As Object
        Private _mainView As Views.Base.BaseView
        Private ReadOnly _dgvRows As New DataGridView With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .VirtualMode = True}
        Public ReadOnly Property RepositoryItems As New XtraEditors.Repository.RepositoryItemCollection

        Public Sub New()
            Controls.Add(_dgvRows)
            AddHandler _dgvRows.CellValueNeeded, Sub(sender, e) e.Value = Convert.ToBoolean(If(TickedValue(e.RowIndex, e.ColumnIndex), False))
            AddHandler _dgvRows.CellValuePushed, Sub(sender, e) TickedValue(e.RowIndex, e.ColumnIndex, CBool(e.Value))
        End Sub

        ''' <summary>
        ''' Shows the view's visible columns, in their order, over the rows of tbl (through the
        ''' DataView the grid was given, if any). A column with a check editor, or of Boolean data,
        ''' shows tick boxes.
        ''' </summary>
        Friend Sub ShowRows(view As Views.Base.ColumnView, tbl As DataTable)
            _dgvRows.DataSource = Nothing
            _dgvRows.Columns.Clear()
            If tbl Is Nothing Then Return
            For Each gcl In view.Columns.Where(Function(c) c.Visible AndAlso tbl.Columns.Contains(c.FieldName)).OrderBy(Function(c) c.VisibleIndex)
                Dim dgcColumn As DataGridViewColumn
                If TypeOf gcl.ColumnEdit Is XtraEditors.Repository.RepositoryItemCheckEdit OrElse tbl.Columns(gcl.FieldName).DataType Is GetType(Boolean) Then
                    dgcColumn = New DataGridViewCheckBoxColumn With {.Tag = gcl.FieldName}
                Else
                    dgcColumn = New DataGridViewTextBoxColumn With {.DataPropertyName = gcl.FieldName}
                End If
                dgcColumn.Name = gcl.FieldName
                dgcColumn.HeaderText = gcl.Caption
                If gcl.Width > 0 Then dgcColumn.Width = gcl.Width
                _dgvRows.Columns.Add(dgcColumn)
            Next
            _dgvRows.DataSource = If(TypeOf _dataSource Is DataView, _dataSource, tbl.DefaultView)
        End Sub

        ''' <summary>
        ''' The value behind a tick box (a column of ticks is unbound): the row's value of the
        ''' column's field, after writing bTicked into it as True or False in the field's type (1 or 0
        ''' in a number) when given.
        ''' </summary>
        Private Function TickedValue(iRow As Integer, iColumn As Integer, Optional bTicked As Boolean? = Nothing) As Object
            Dim drvRow = TryCast(_dgvRows.Rows(iRow).DataBoundItem, DataRowView)
            Dim sField = TryCast(_dgvRows.Columns(iColumn).Tag, String)
            If drvRow Is Nothing OrElse sField Is Nothing Then Return Nothing
            If bTicked.HasValue Then drvRow(sField) = Convert.ChangeType(bTicked.Value, drvRow.Row.Table.Columns(sField).DataType)
            Return If(IsDBNull(drvRow(sField)), Nothing, drvRow(sField))
        End Function

        ''' <summary>The designer's initialisation brackets; nothing is deferred.</summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                If _mainView IsNot Nothing Then _mainView.OnDataSourceChanged()
            End Set
        End Property

        Public Property MainView As Views.Base.BaseView
            Get
                Return _mainView
            End Get
            Set(value As Views.Base.BaseView)
                _mainView = value
                If value IsNot Nothing Then
                    value.GridControl = Me
                    value.OnDataSourceChanged()
                End If
            End Set
        End Property

        Public ReadOnly Property DefaultView As Views.Base.BaseView
            Get
                Return _mainView
            End Get
        End Property

        Public Sub ForceInitialize()
            If _mainView IsNot Nothing Then _mainView.OnDataSourceChanged()
        End Sub

        Public Sub RefreshDataSource()
            If _mainView IsNot Nothing Then _mainView.RefreshData()
        End Sub
    End Class

    Public Enum FormatConditionEnum
        None
        Equal
        NotEqual
        Between
        NotBetween
        Less
        Greater
        GreaterOrEqual
        LessOrEqual
        Expression
    End Enum

    ''' <summary>A rule that paints a view's rows or cells when its condition holds.</summary>
    Public Class StyleFormatCondition
        Public Property Condition As FormatConditionEnum
        Public Property Expression As String = ""
        Public Property Value1 As Object
        Public Property Value2 As Object
        Public Property Column As Columns.GridColumn
        Public Property ApplyToRow As Boolean
        Public ReadOnly Property Appearance As New Utils.AppearanceObject
        Public Sub New()
        End Sub
        Public Sub New(condition As FormatConditionEnum)
            Me.Condition = condition
        End Sub
        ''' <summary>
        ''' tag is dropped, as this class has no Tag property; DevExpress keeps it in the
        ''' condition's Tag.
        ''' </summary>
        Public Sub New(condition As FormatConditionEnum, column As Columns.GridColumn, tag As Object, val1 As Object)
            Me.Condition = condition
            Me.Column = column
            Value1 = val1
        End Sub
    End Class

    Public Class StyleFormatConditionCollection
        Inherits System.Collections.ObjectModel.Collection(Of StyleFormatCondition)
    End Class
End Namespace

Namespace XtraGrid.Views.Base
    ''' <summary>The view a GridControl shows its data through.</summary>
    Partial Public MustInherit Class BaseView
        Inherits Component
        Implements ISupportInitialize
        ''' <summary>The designer's initialisation brackets; nothing is deferred.</summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
        Public Property GridControl As GridControl
        Friend MustOverride Sub OnDataSourceChanged()
        Public Overridable Sub RefreshData()
            OnDataSourceChanged()
        End Sub
    End Class

    Public Class ColumnView
        Inherits BaseView
        Public ReadOnly Property Columns As New Columns.GridColumnCollection(Me)

        Friend Overrides Sub OnDataSourceChanged()
            Dim tbl = DataTable
            If tbl IsNot Nothing Then
                ' Every data column lacking a grid column gets a visible one at the end, even when
                ' the view already has columns; DevExpress creates columns automatically only when
                ' the view has none.
                For Each col As DataColumn In tbl.Columns
                    If Columns(col.ColumnName) Is Nothing Then
                        Dim gcl As New Columns.GridColumn With {.FieldName = col.ColumnName, .Caption = col.ColumnName, .Visible = True}
                        gcl.VisibleIndex = Columns.Count
                        Columns.Add(gcl)
                    End If
                Next
            End If
            If GridControl IsNot Nothing AndAlso GridControl.MainView Is Me Then GridControl.ShowRows(Me, tbl)
        End Sub

        ''' <summary>The rows behind the view, whatever the grid's DataSource is.</summary>
        Protected ReadOnly Property DataTable As DataTable
            Get
                If GridControl Is Nothing Then Return Nothing
                Dim src = GridControl.DataSource
                If TypeOf src Is DataTable Then Return src
                If TypeOf src Is DataView Then Return CType(src, DataView).Table
                If TypeOf src Is DataSet AndAlso CType(src, DataSet).Tables.Count > 0 Then Return CType(src, DataSet).Tables(0)
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                Dim tbl = DataTable
                If tbl Is Nothing Then Return 0
                ' Counts the table's DefaultView even when the grid was given another DataView, so
                ' that view's filter and sort are not seen here or in GetRowCellValue, unlike
                ' DevExpress, where row handles follow the rows the view shows.
                Return tbl.DefaultView.Count
            End Get
        End Property

        Public Function GetRowCellValue(rowHandle As Integer, fieldName As String) As Object
            Dim tbl = DataTable
            If tbl Is Nothing OrElse rowHandle < 0 OrElse rowHandle >= tbl.DefaultView.Count Then Return Nothing
            Return tbl.DefaultView(rowHandle)(fieldName)
        End Function

        Public Function GetRowCellValue(rowHandle As Integer, column As Columns.GridColumn) As Object
            Return GetRowCellValue(rowHandle, column.FieldName)
        End Function
    End Class
End Namespace

Namespace XtraGrid.Views.Grid
    Public Enum GroupFooterShowMode
        Hidden
        VisibleIfExpanded
        VisibleAlways
    End Enum

    ''' <summary>The grid's table view: rows and columns.</summary>
    Partial Public Class GridView
        Inherits Base.ColumnView
        ''' <summary>
        ''' These are only stored: ShowRows paints no condition's Appearance and shows no group
        ''' summaries, both of which a DevExpress GridView does.
        ''' </summary>
        Public ReadOnly Property FormatConditions As New StyleFormatConditionCollection
        Public ReadOnly Property GroupSummary As New GridGroupSummaryItemCollection
        ''' <summary>
        ''' Only stored; setting it moves no current row in the painted grid, unlike DevExpress,
        ''' where it focuses that row.
        ''' </summary>
        Public Property FocusedRowHandle As Integer
        Public Sub New()
        End Sub
        Public Sub New(grid As GridControl)
            GridControl = grid
        End Sub
    End Class
End Namespace

Namespace XtraGrid
    Public Class GridGroupSummaryItem
        Public Property FieldName As String = ""
        Public Property DisplayFormat As String = ""
        Public Property SummaryType As Data.SummaryItemType
        Public Property ShowInGroupColumnFooter As Columns.GridColumn
        ''' <summary>The name of the footer the summary is shown in.</summary>
        Public Property ShowInGroupColumnFooterName As String = ""
        Public Sub New()
        End Sub
        Public Sub New(summaryType As Data.SummaryItemType, fieldName As String, showInGroupColumnFooter As Columns.GridColumn, displayFormat As String)
            Me.SummaryType = summaryType
            Me.FieldName = fieldName
            Me.ShowInGroupColumnFooter = showInGroupColumnFooter
            Me.DisplayFormat = displayFormat
        End Sub
    End Class

    Public Class GridGroupSummaryItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridGroupSummaryItem)
    End Class
End Namespace

Namespace XtraGrid.Columns
    ''' <summary>One column of a grid view, bound to a field of the data.</summary>
    Partial Public Class GridColumn
        Public Property FieldName As String = ""
        Public Property Caption As String = ""
        Public Property Name As String = ""
        Public Property Visible As Boolean = True
        Public Property VisibleIndex As Integer
        Public Property Width As Integer = 75
        Public Property ColumnEdit As XtraEditors.Repository.RepositoryItem
        ''' <summary>
        ''' SortOrder, GroupIndex, DisplayFormat and the appearances are only stored: ShowRows
        ''' neither sorts, groups, formats nor colours the shown cells by them, as DevExpress does.
        ''' </summary>
        Public Property SortOrder As Data.ColumnSortOrder
        Public Property GroupIndex As Integer = -1
        Public ReadOnly Property DisplayFormat As New Utils.FormatInfo
        Public ReadOnly Property AppearanceCell As New Utils.AppearanceObject
        Public ReadOnly Property AppearanceHeader As New Utils.AppearanceObject
    End Class

    Partial Public Class GridColumnCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridColumn)
        Default Public Overloads ReadOnly Property Item(fieldName As String) As GridColumn
            Get
                For Each col In Me
                    If String.Equals(col.FieldName, fieldName, StringComparison.OrdinalIgnoreCase) Then Return col
                Next
                Return Nothing
            End Get
        End Property
        Public Function ColumnByFieldName(fieldName As String) As GridColumn
            Return Item(fieldName)
        End Function
    End Class

    Public Class GridColumnSortInfo
        Public Property Column As GridColumn
        Public Property SortOrder As Data.ColumnSortOrder
        Public Sub New(column As GridColumn, sortOrder As Data.ColumnSortOrder)
            Me.Column = column
            Me.SortOrder = sortOrder
        End Sub
    End Class
End Namespace

Namespace Data
    Public Enum ColumnSortOrder
        None
        Ascending
        Descending
    End Enum

    Public Enum SummaryItemType
        Sum
        Min
        Max
        Count
        Average
        Custom
        None
    End Enum
End Namespace
