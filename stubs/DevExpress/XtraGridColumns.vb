' Stands in for the DevExpress WinForms suite (XtraGrid, Utils, XtraEditors): a grid column's options,
' summaries and best fit, a view's update batching, and editor settings; only the members DBStructure calls.
Namespace Utils
    Public Enum DefaultBoolean
        [True]
        [False]
        [Default]
    End Enum
End Namespace

Namespace XtraGrid
    ''' <summary>A total shown under a column (sum, count, ...).</summary>
    Public Class GridColumnSummaryItem
        Public Property SummaryType As Data.SummaryItemType = Data.SummaryItemType.None
        Public Property FieldName As String = ""
        Public Property DisplayFormat As String = ""
    End Class

    Public Class GridColumnSummaryItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridColumnSummaryItem)
        Public Overloads Function Add(summaryType As Data.SummaryItemType, fieldName As String, displayFormat As String) As GridColumnSummaryItem
            Dim item As New GridColumnSummaryItem With {.SummaryType = summaryType, .FieldName = fieldName, .DisplayFormat = displayFormat}
            Add(item)
            Return item
        End Function
    End Class
End Namespace

Namespace XtraGrid.Views.Base
    Partial Public MustInherit Class BaseView
        ''' <summary>Holds back the grid's repainting until the matching EndUpdate.</summary>
        Public Sub BeginUpdate()
            If GridControl IsNot Nothing Then GridControl.BeginUpdate()
        End Sub
        Public Sub EndUpdate()
            If GridControl IsNot Nothing Then GridControl.EndUpdate()
        End Sub
    End Class
End Namespace

Namespace XtraGrid.Columns
    Public Enum ColumnGroupInterval
        [Default]
        Value
        [Date]
        DateMonth
        DateYear
        DateRange
        Alphabetical
        DisplayText
    End Enum

    ''' <summary>
    ''' ShowRows applies none of these options, so a column with AllowEdit off or ReadOnly on still
    ''' takes input in the painted grid, unlike DevExpress.
    ''' </summary>
    Public Class OptionsColumn
        Public Property AllowEdit As Boolean = True
        Public Property [ReadOnly] As Boolean
        Public Property ShowCaption As Boolean = True
        Public Property ShowInCustomizationForm As Boolean = True
        Public Property Printable As Utils.DefaultBoolean = Utils.DefaultBoolean.Default
        Public Property FixedWidth As Boolean
    End Class

    Partial Public Class GridColumn
        Private _iMinWidth As Integer = 20
        Friend Property View As Views.Base.ColumnView
        Public ReadOnly Property OptionsColumn As New OptionsColumn
        ''' <summary>
        ''' Only stored: no footer is drawn, so no summary is computed or shown, whereas DevExpress
        ''' shows them in the view's footer when it is visible.
        ''' </summary>
        Public ReadOnly Property Summary As New GridColumnSummaryItemCollection
        Public Property AbsoluteIndex As Integer
        Public Property GroupInterval As ColumnGroupInterval
        ''' <summary>The type of the bound data column (Object when unbound).</summary>
        Public Property ColumnType As Type
            Get
                If _columnType IsNot Nothing Then Return _columnType
                Dim tbl = BoundTable()
                If tbl IsNot Nothing AndAlso tbl.Columns.Contains(FieldName) Then Return tbl.Columns(FieldName).DataType
                Return GetType(Object)
            End Get
            Set(value As Type)
                _columnType = value
            End Set
        End Property
        Private _columnType As Type

        ''' <summary>True when the cells can't be edited.</summary>
        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return OptionsColumn.ReadOnly OrElse Not OptionsColumn.AllowEdit
            End Get
        End Property

        Public Property MinWidth As Integer
            Get
                Return _iMinWidth
            End Get
            Set(value As Integer)
                _iMinWidth = value
                If Width < value Then Width = value
            End Set
        End Property

        Private Function BoundTable() As DataTable
            If View Is Nothing OrElse View.GridControl Is Nothing Then Return Nothing
            Dim src = View.GridControl.DataSource
            If TypeOf src Is DataTable Then Return CType(src, DataTable)
            If TypeOf src Is DataView Then Return CType(src, DataView).Table
            If TypeOf src Is DataSet AndAlso CType(src, DataSet).Tables.Count > 0 Then Return CType(src, DataSet).Tables(0)
            Return Nothing
        End Function

        ''' <summary>The width that shows the caption and every cell's text, in the grid's font.</summary>
        Public Function GetBestWidth() As Integer
            Dim fnt = If(View IsNot Nothing AndAlso View.GridControl IsNot Nothing, View.GridControl.Font, Control.DefaultFont)
            Dim iWidth = TextRenderer.MeasureText(Caption, fnt).Width
            If View IsNot Nothing Then
                For iRow = 0 To View.RowCount - 1
                    iWidth = Math.Max(iWidth, TextRenderer.MeasureText(DisplayFormat.GetDisplayText(View.GetRowCellValue(iRow, FieldName)), fnt).Width)
                Next
            End If
            Return Math.Max(MinWidth, iWidth + 8)
        End Function

        Public Sub BestFit()
            ' Only the stored Width changes; the painted column keeps its width until ShowRows
            ' runs again, whereas DevExpress resizes the shown column at once.
            Width = GetBestWidth()
        End Sub
    End Class

    Partial Public Class GridColumnCollection
        Private ReadOnly _view As Views.Base.ColumnView
        Public Sub New()
        End Sub
        Public Sub New(view As Views.Base.ColumnView)
            _view = view
        End Sub

        ''' <summary>Adds a visible column bound to fieldName, after the visible ones.</summary>
        Public Function AddVisible(fieldName As String) As GridColumn
            Dim col As New GridColumn With {.FieldName = fieldName, .Caption = fieldName, .Name = "col" & fieldName, .Visible = True}
            col.VisibleIndex = Me.Where(Function(c) c.Visible).Count()
            Add(col)
            Return col
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As GridColumn)
            item.View = _view
            MyBase.InsertItem(index, item)
        End Sub
    End Class
End Namespace

Namespace XtraEditors.Repository
    ''' <summary>A time editor's settings.</summary>
    Public Class RepositoryItemTimeEdit
        Inherits RepositoryItemDateEdit
    End Class
End Namespace

Namespace LookAndFeel
    Public Class UserLookAndFeel
        Public Property UseWindowsXPTheme As Boolean
        Public Property UseDefaultLookAndFeel As Boolean = True
    End Class
End Namespace
