''' <summary>A text column of a standard grid.</summary>
Public Class DataGridTextColumn
    Inherits DataGridTextBoxColumn
    ''' <summary>The edit type of a plain text column (as SetGridCol takes it).</summary>
    Public Const TextBoxEditType As Integer = 1

    Private _bEditing As Boolean

    ''' <summary>
    ''' The cell's text as it stood when its edit began (or as a handler set it after writing the
    ''' cell itself). Committing an edit whose text differs raises ValueChanged.
    ''' </summary>
    Public Property LastValue As String = ""

    ''' <summary>Raised after the user's edit of a cell of this column is written to the row with a new value.</summary>
    Public Event ValueChanged As EventHandler

    Protected Overloads Overrides Sub Edit(source As CurrencyManager, rowNum As Integer, bounds As Rectangle, [readOnly] As Boolean, displayText As String, cellIsVisible As Boolean)
        MyBase.Edit(source, rowNum, bounds, [readOnly], displayText, cellIsVisible)
        If Not _bEditing Then
            _bEditing = True
            LastValue = TextBox.Text
        End If
    End Sub

    Protected Overrides Function Commit(dataSource As CurrencyManager, rowNum As Integer) As Boolean
        Dim bChanged = _bEditing AndAlso TextBox.Text <> LastValue
        Dim bDone = MyBase.Commit(dataSource, rowNum)
        If bDone Then
            _bEditing = False
            If bChanged Then
                LastValue = TextBox.Text
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End If
        End If
        Return bDone
    End Function

    Protected Overrides Sub Abort(rowNum As Integer)
        _bEditing = False
        MyBase.Abort(rowNum)
    End Sub

    ''' <summary>Paints the cell, on its row's colour when the grid colours rows.</summary>
    Protected Overloads Overrides Sub Paint(g As Graphics, bounds As Rectangle, source As CurrencyManager, rowNum As Integer, backBrush As Brush, foreBrush As Brush, alignToRight As Boolean)
        Dim grd = TryCast(If(DataGridTableStyle Is Nothing, Nothing, DataGridTableStyle.DataGrid), DBGrid)
        If grd IsNot Nothing AndAlso Not grd.IsSelected(rowNum) Then
            Dim clr = grd.RowColour(source, rowNum)
            If Not clr.IsEmpty Then
                Using br As New SolidBrush(clr)
                    MyBase.Paint(g, bounds, source, rowNum, br, foreBrush, alignToRight)
                End Using
                Return
            End If
        End If
        MyBase.Paint(g, bounds, source, rowNum, backBrush, foreBrush, alignToRight)
    End Sub
End Class

''' <summary>A read-only text column: clicking a cell selects the whole row instead of editing it.</summary>
Public Class DataGridNoActiveCellColumn_SelectRow
    Inherits DataGridTextBoxColumn
    Protected Overloads Overrides Sub Edit(source As CurrencyManager, rowNum As Integer, bounds As Rectangle, [readOnly] As Boolean, displayText As String, cellIsVisible As Boolean)
        If DataGridTableStyle IsNot Nothing AndAlso DataGridTableStyle.DataGrid IsNot Nothing Then
            DataGridTableStyle.DataGrid.Select(rowNum)
        End If
    End Sub
End Class

''' <summary>A text column whose cells select the full row when clicked.</summary>
Public Class DataGridSelectFullRow
    Inherits DataGridNoActiveCellColumn_SelectRow
End Class

Public Delegate Sub DataGridBoolColEventHandler(sender As Object, e As EventArgs)

''' <summary>A check box column of a standard grid.</summary>
Public Class DataGridBoolCol
    Inherits DataGridBoolColumn

    ''' <summary>Raised after a cell's ticked state is changed and written to the row.</summary>
    Public Event ValueChanged As DataGridBoolColEventHandler

    ''' <summary>The suite's flags are 0/1 number columns: a cell that holds a number reads as ticked when it is not 0.</summary>
    Protected Overrides Function GetColumnValueAtRow(source As CurrencyManager, rowNum As Integer) As Object
        Dim oValue = If(PropertyDescriptor Is Nothing, Nothing, PropertyDescriptor.GetValue(source.List(rowNum)))
        If TypeOf oValue Is Integer OrElse TypeOf oValue Is Long OrElse TypeOf oValue Is Short OrElse TypeOf oValue Is Byte Then Return CLng(oValue) <> 0
        Return MyBase.GetColumnValueAtRow(source, rowNum)
    End Function

    Protected Overrides Function Commit(dataSource As CurrencyManager, rowNum As Integer) As Boolean
        Dim oBefore = GetColumnValueAtRow(dataSource, rowNum)
        Dim bDone = MyBase.Commit(dataSource, rowNum)
        If bDone AndAlso Not Equals(oBefore, GetColumnValueAtRow(dataSource, rowNum)) Then
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End If
        Return bDone
    End Function
End Class

''' <summary>
''' A column whose cells pick their value from a list: ComboBox holds the list (DataSource,
''' DisplayMember, ValueMember). A cell holds the value and shows the matching display text; editing
''' a cell shows the combo box over it.
''' </summary>
Public Class DataGridComboBoxColumn
    Inherits DataGridTextBoxColumn

    Public ReadOnly Property ComboBox As New ComboBox With {.Visible = False}
    Private _iEditRow As Integer = -1

    ''' <summary>The display text of a value, looked up in the combo box's list.</summary>
    Private Function DisplayText(oValue As Object) As String
        If oValue Is Nothing OrElse oValue Is DBNull.Value Then Return NullText
        If ComboBox.ValueMember = "" Then Return oValue.ToString
        For Each itm In ComboBox.Items
            Dim prop = ComponentModel.TypeDescriptor.GetProperties(itm).Find(ComboBox.ValueMember, True)
            If prop IsNot Nothing AndAlso Convert.ToString(prop.GetValue(itm)) = Convert.ToString(oValue) Then Return ComboBox.GetItemText(itm)
        Next
        Return oValue.ToString
    End Function

    Protected Overloads Overrides Sub Paint(g As Graphics, bounds As Rectangle, source As CurrencyManager, rowNum As Integer, backBrush As Brush, foreBrush As Brush, alignToRight As Boolean)
        g.FillRectangle(backBrush, bounds)
        Dim rc = bounds
        rc.Inflate(-2, -2)
        Using fmt As New StringFormat
            If alignToRight Then fmt.FormatFlags = StringFormatFlags.DirectionRightToLeft
            g.DrawString(DisplayText(GetColumnValueAtRow(source, rowNum)), DataGridTableStyle.DataGrid.Font, foreBrush, rc, fmt)
        End Using
    End Sub

    Protected Overloads Overrides Sub Edit(source As CurrencyManager, rowNum As Integer, bounds As Rectangle, [readOnly] As Boolean, displayText As String, cellIsVisible As Boolean)
        If [readOnly] OrElse Me.ReadOnly Then Return
        Dim grd = DataGridTableStyle.DataGrid
        If ComboBox.Parent IsNot grd Then grd.Controls.Add(ComboBox)
        _iEditRow = rowNum
        Dim oValue = GetColumnValueAtRow(source, rowNum)
        If oValue Is DBNull.Value Then
            ComboBox.SelectedIndex = -1
        ElseIf ComboBox.ValueMember <> "" Then
            ComboBox.SelectedValue = oValue
        Else
            ComboBox.SelectedItem = oValue
        End If
        ComboBox.Bounds = bounds
        ComboBox.Visible = cellIsVisible
        If cellIsVisible Then ComboBox.Focus()
    End Sub

    Protected Overrides Function Commit(dataSource As CurrencyManager, rowNum As Integer) As Boolean
        If _iEditRow < 0 Then Return True
        Dim oValue = If(ComboBox.ValueMember <> "", ComboBox.SelectedValue, ComboBox.SelectedItem)
        SetColumnValueAtRow(dataSource, rowNum, If(oValue, DBNull.Value))
        _iEditRow = -1
        ComboBox.Visible = False
        Invalidate()
        Return True
    End Function

    Protected Overrides Sub Abort(rowNum As Integer)
        _iEditRow = -1
        ComboBox.Visible = False
        Invalidate()
    End Sub

    Protected Overrides Sub ConcedeFocus()
        ComboBox.Visible = False
        MyBase.ConcedeFocus()
    End Sub
End Class

Public Enum eLegendWindowStartupLocation
    TopLeft
    TopRight
    BottomLeft
    BottomRight
End Enum
