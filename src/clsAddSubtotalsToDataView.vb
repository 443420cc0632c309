' Adds subtotal, sub-subtotal and grand total rows to a DataView by summing a configured list of
' numeric columns. The settings come either straight from the caller or from a parameter-table
' entry keyed by a code. AddSubTotalsToDataView sorts the view with GetSort and walks it once,
' keeping three running total rows. Each finished total row is stored in a list when its group or
' subgroup value changes, and the lists are inserted into the underlying table at the end. The
' table must carry the marker columns Sort, IsSubTotal and IsGrandTotal, plus IsSubSubTotal and
' SubSubTotalSort when a subgroup is used. ColourCode is optional and links these rows to
' ColourSubTotalRows.
Imports DBConnector
Imports ManageParameters.ManageParameters
Public Class clsAddSubtotalsToDataView

    ''' <summary>
    ''' Finished subtotal rows, one per group value, collected during AddSubTotalsToDataView and
    ''' inserted into the table after the loop; replaced with a new list on each call.
    ''' </summary>
    Private _lstAllSubTotalRowHashTable As List(Of DataRow)
    ''' <summary>
    ''' Finished sub-subtotal rows, one per run of equal group and subgroup values, filled and reset
    ''' the same way.
    ''' </summary>
    Private _lstSubDivisionRows As List(Of DataRow)
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Optional column whose integer value is copied to each total row and sorted descending ahead
    ''' of the group column; an empty value turns the special sort off.
    ''' </summary>
    Private sSpecialSortColumn As String
    ''' <summary>
    ''' Names of the columns to sum; each must exist in the table and hold numbers.
    ''' </summary>
    Private lstColumnsToAdd As List(Of String)
    ''' <summary>
    ''' Either -1 or +1, written into Sort or SubSubTotalSort of total rows so they sort before or
    ''' after their detail rows.
    ''' </summary>
    Private enmSubTotalLocation As eSubTotalLocation
    Private sColumnToGroupBy As String
    Private sSubColumnToGroupBy As String

    Public Property SpecialSortColumn() As String
        Get
            Return sSpecialSortColumn
        End Get
        Set(ByVal value As String)
            sSpecialSortColumn = value
        End Set
    End Property

    ''' <summary>
    ''' Takes every setting directly; the group column is required, while an empty subgroup or
    ''' special sort column turns that feature off.
    ''' </summary>
    Sub New(lstColumnsToAdd As List(Of String), enmSubTotalLocation As eSubTotalLocation, sColumnToGroupBy As String, sSubColumnToGroupBy As String, sSpecialSortColumn As String, typConnection As clsConnectionVars)

        Try
            _typConnection = typConnection
            Me.ColumnsToAdd = lstColumnsToAdd
            Me.enmSubTotalLocation = enmSubTotalLocation
            Me.sColumnToGroupBy = sColumnToGroupBy
            Me.sSpecialSortColumn = sSpecialSortColumn
            Me.sSubColumnToGroupBy = sSubColumnToGroupBy
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Loads every setting from one entry of the LIST_OF_COLUMNS_FOR_ADD_COLUMNS_TO_SUBTOTAL
    ''' parameter, looked up by the given code: TextField1 holds the comma-separated columns to sum,
    ''' NumField1 the location, and TextField2, TextField3 and TextField4 the group, subgroup and
    ''' special sort columns.
    ''' </summary>
    Sub New(sLstOfColumnsCode As String, typConnection As clsConnectionVars)

        Try
            _typConnection = typConnection
            Dim ListColumnsToAdd As String = clsParamVar.GetValue(typConnection, "LIST_OF_COLUMNS_FOR_ADD_COLUMNS_TO_SUBTOTAL", ReturnTypes.Code, sLstOfColumnsCode, ReturnTypes.TextField1, False, False)
            ColumnsToAdd = GenerateColumnListFromCommaSeparatedList(ListColumnsToAdd)

            ' NumField1 is cast straight to the enum, so it should hold -1 for above or 1 for
            ' below.
            enmSubTotalLocation = CType(clsParamVar.GetValue(typConnection, "LIST_OF_COLUMNS_FOR_ADD_COLUMNS_TO_SUBTOTAL", ReturnTypes.Code, sLstOfColumnsCode, ReturnTypes.NumField1, False, False), eSubTotalLocation)

            sColumnToGroupBy = clsParamVar.GetValue(typConnection, "LIST_OF_COLUMNS_FOR_ADD_COLUMNS_TO_SUBTOTAL", ReturnTypes.Code, sLstOfColumnsCode, ReturnTypes.TextField2, False, False)

            sSubColumnToGroupBy = clsParamVar.GetValue(typConnection, "LIST_OF_COLUMNS_FOR_ADD_COLUMNS_TO_SUBTOTAL", ReturnTypes.Code, sLstOfColumnsCode, ReturnTypes.TextField3, False, False)

            sSpecialSortColumn = clsParamVar.GetValue(typConnection, "LIST_OF_COLUMNS_FOR_ADD_COLUMNS_TO_SUBTOTAL", ReturnTypes.Code, sLstOfColumnsCode, ReturnTypes.TextField4, False, False)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Splits on commas and trims each piece, so "Qty, Value " gives "Qty" and "Value". An empty
    ''' string yields one empty name; if the split fails, the handler is called and an empty list is
    ''' returned.
    ''' </summary>
    Private Function GenerateColumnListFromCommaSeparatedList(sList As String) As List(Of String)

        Dim lstResult As New List(Of String)

        Try

            Dim ColArray() As String = sList.Split(","c)

            For Each sCol As String In ColArray
                lstResult.Add(sCol.Trim)
            Next

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstResult
    End Function

    ''' <summary>
    ''' Stored as-is in Sort or SubSubTotalSort; under an ascending sort, -1 puts a total row ahead
    ''' of detail rows holding a larger value there, such as 0, and +1 puts it behind them.
    ''' </summary>
    Public Enum eSubTotalLocation

        AboveRows = -1
        BelowRows = +1
    End Enum

    ''' <summary>
    ''' Numbers written to ColourCode; ColourSubTotalRows passes CStr of the same value, for example
    ''' "2" for SubTotalRows, as the colour key, so the two must agree.
    ''' </summary>
    Public Enum enumRowName

        GrandTotal = 1
        SubTotalRows = 2
        SubSubTotalRows = 3

    End Enum

    Public Property ColumnsToAdd() As List(Of String)
        Get
            Return lstColumnsToAdd
        End Get
        Set(ByVal value As List(Of String))
            lstColumnsToAdd = value
        End Set
    End Property

    Public Property SubTotalLocation() As eSubTotalLocation
        Get
            Return enmSubTotalLocation
        End Get
        Set(ByVal value As eSubTotalLocation)
            enmSubTotalLocation = value
        End Set
    End Property

    Public Property ColumnToGroupBy() As String
        Get
            Return sColumnToGroupBy
        End Get
        Set(ByVal value As String)
            sColumnToGroupBy = value
        End Set
    End Property

    Public Property SubColumnToGroupBy() As String
        Get
            Return sSubColumnToGroupBy
        End Get
        Set(ByVal value As String)
            sSubColumnToGroupBy = value
        End Set
    End Property

    ''' <summary>
    ''' Returns with no change for an empty view. Otherwise it sorts the view, then at each position
    ''' compares the group value (and subgroup value) with the previous row's. On a change, the
    ''' finished total row is stored with the previous values and a fresh zeroed row is started, and
    ''' then the current row is added to all running totals. With groups A, A, B: positions 0 and 1
    ''' add to A, position 2 stores A and starts B, and the last-row check stores B, giving two
    ''' subtotal rows and one grand total.
    ''' </summary>
    Public Function AddSubTotalsToDataView(dtvView As DataView)

        Try

            'Exit if dataview contains no records
            If dtvView.Count < 1 Then Exit Function


            'Setup empty sub row 
            Dim rowSubTotalValueForRow As DataRow = GenerateBlankRow(dtvView.Table.NewRow)
            ' Each total row comes from Table.NewRow, so it has the table's schema but stays
            ' detached until it is inserted at the end.
            Dim rowSubSubTotalValueForRow As DataRow = GenerateBlankRow(dtvView.Table.NewRow)
            Dim rowGrandTotalValueForRow As DataRow = GenerateGrandTotalRow(dtvView.Table.NewRow)

            'empty list to hold subtotals
            _lstAllSubTotalRowHashTable = New List(Of DataRow)
            _lstSubDivisionRows = New List(Of DataRow)


            'Sort dataview in order to group values
            dtvView.Sort = GetSort()

            ' The sort above puts equal group and subgroup values next to each other, which the
            ' change detection depends on; seeding the previous values from the first sorted row
            ' keeps position 0 from counting as a break.
            Dim objLastDivision As Object = dtvView(0).Item(ColumnToGroupBy)
            Dim objLastSubDivision As Object = If(SubColumnToGroupBy = "", Nothing, dtvView(0).Item(SubColumnToGroupBy))

            ' Holds the special sort value of the previous row, so a stored subtotal takes the
            ' value of the group it closes rather than the new group's first row.
            Dim iSpecialSortForRow As Integer = GetSpecialSortValue(0, dtvView)


            For iCounter As Integer = 0 To dtvView.Table.Rows.Count - 1

                'Start of new division, add to subtotal list and clear subtotal row
                If Not iCounter = 0 AndAlso Not dtvView(iCounter).Item(ColumnToGroupBy).Equals(objLastDivision) Then

                    'Now that we are on a new row insert the previous subtotal row into some form of storage structure
                    StoreSubTotalRowInOverallResults(rowSubTotalValueForRow, objLastDivision, _lstAllSubTotalRowHashTable, iSpecialSortForRow)

                    'Add current value to new blank subtotal row
                    rowSubTotalValueForRow = GenerateBlankRow(dtvView.Table.NewRow)
                End If

                'Start of new subdivision, add to sub-subtotal list and clear sub-subtotal row
                If sSubColumnToGroupBy <> "" AndAlso Not iCounter = 0 Then

                    ' A change in either column ends the sub-subtotal, so the same subgroup value
                    ' under two different groups still gives two rows.
                    If Not dtvView(iCounter).Item(ColumnToGroupBy).Equals(objLastDivision) OrElse Not dtvView(iCounter).Item(SubColumnToGroupBy).Equals(objLastSubDivision) Then
                        ' Runs whose subgroup value is DBNull get no sub-subtotal row, but the
                        ' running row is still reset below.
                        If Not objLastSubDivision.Equals(DBNull.Value) Then
                            StoreSubSubTotalRowInOverallResults(rowSubSubTotalValueForRow, objLastDivision, objLastSubDivision, _lstSubDivisionRows, iSpecialSortForRow)
                        End If

                        'Add current value to new blank subtotal row
                        rowSubSubTotalValueForRow = GenerateBlankRow(dtvView.Table.NewRow)
                    End If

                End If

                'Add value i to current subtotal 
                rowSubTotalValueForRow = AddToSubTotalValuesForRow(dtvView, rowSubTotalValueForRow, iCounter)
                rowGrandTotalValueForRow = AddToSubTotalValuesForRow(dtvView, rowGrandTotalValueForRow, iCounter)
                ' The return value isn't needed because the row is changed in place. The last-row
                ' check comes after all additions so the final stored totals include the current
                ' row.
                If Me.SubColumnToGroupBy <> "" Then AddToSubTotalValuesForRow(dtvView, rowSubSubTotalValueForRow, iCounter)

                'If last row then add the last subtotal rows to collection
                HandleFinalRowInsertIfLastRow(iCounter, dtvView, rowSubTotalValueForRow, rowSubSubTotalValueForRow)

                'Store current value as last value (so we can compare to it in next loop below)
                objLastDivision = dtvView(iCounter).Item(ColumnToGroupBy)

                'Store current value as last value (so we can compare to it in next loop below)
                If SubColumnToGroupBy <> "" Then objLastSubDivision = dtvView(iCounter).Item(SubColumnToGroupBy)

                ' Read after the comparisons above, so in the next iteration it is the previous
                ' row's value.
                iSpecialSortForRow = GetSpecialSortValue(iCounter, dtvView)

            Next

            'Pass all sub-total items back into original dataview
            PutFinalResultsIntoDataView(dtvView, _lstAllSubTotalRowHashTable)
            ' The subtotal list filled table positions 0 upward, and this list is inserted at the
            ' same positions ahead of it; the view's sort, not the table position, decides where
            ' the rows appear in the view.
            PutFinalResultsIntoDataView(dtvView, _lstSubDivisionRows)

            'Put grand total at top of dataview
            StoreGrandTotalInFinalResults(rowGrandTotalValueForRow, dtvView)

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Stores both running rows only at the last index, using that row's own group, subgroup and
    ''' special sort values, because no later row exists to trigger the usual break.
    ''' </summary>
    Private Sub HandleFinalRowInsertIfLastRow(iRow As Integer, dtvView As DataView, rowSubTotalValueForRow As DataRow, rowSubSubTotalValueForRow As DataRow)

        Try

            Dim iSpecialSortValue As Integer = GetSpecialSortValue(iRow, dtvView)

            If iRow = dtvView.Table.Rows.Count - 1 Then
                StoreSubTotalRowInOverallResults(rowSubTotalValueForRow, dtvView(iRow).Item(ColumnToGroupBy), _lstAllSubTotalRowHashTable, iSpecialSortValue)

                ' Same DBNull rule as the main loop: a null final subgroup gets no sub-subtotal
                ' row.
                If SubColumnToGroupBy <> "" AndAlso Not dtvView(iRow).Item(SubColumnToGroupBy).Equals(DBNull.Value) Then
                    StoreSubSubTotalRowInOverallResults(rowSubSubTotalValueForRow, dtvView(iRow).Item(ColumnToGroupBy), dtvView(iRow).Item(SubColumnToGroupBy), _lstSubDivisionRows, iSpecialSortValue)
                End If

            End If

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when no special sort column is set; otherwise converts the cell at that view
    ''' position with CInt, so a value that can't be converted goes to the handler and 0 is
    ''' returned.
    ''' </summary>
    Public Function GetSpecialSortValue(iCounter As Integer, dtvView As DataView) As Integer

        Dim iSpecialSortForRow As Integer = 0

        Try

            If SpecialSortColumn <> "" Then
                iSpecialSortForRow = CInt(dtvView(iCounter).Item(sSpecialSortColumn))
            End If

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return iSpecialSortForRow

    End Function

    ''' <summary>
    ''' With special column Priority, group Region and subgroup Branch this gives "IsGrandTotal asc,
    ''' Priority desc , Region asc , Sort  asc,Branch asc , SubSubTotalSort asc". Every column named
    ''' must exist in the table, or setting the view's Sort fails.
    ''' </summary>
    Public Function GetSort() As String

        Dim strSort As String = ""

        Try

            strSort = "IsGrandTotal asc, "

            If SpecialSortColumn <> "" Then strSort &= SpecialSortColumn & " desc , "

            strSort &= ColumnToGroupBy & " asc , Sort  asc"


            If SubColumnToGroupBy <> "" Then strSort &= "," & SubColumnToGroupBy & " asc , SubSubTotalSort asc"

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSort

    End Function

    ''' <summary>
    ''' Adds the cell at the view position to the running value in each summed column; Val first
    ''' turns the current total, which GenerateBlankRow set to 0, into a Double. Returns the same
    ''' row object it was given.
    ''' </summary>
    Private Function AddToSubTotalValuesForRow(dtvView As DataView, rowSubTotalValueForRow As DataRow, iRow As Integer) As DataRow

        Try

            For Each sCol As String In ColumnsToAdd
                rowSubTotalValueForRow.Item(sCol) = Val(rowSubTotalValueForRow.Item(sCol)) + dtvView(iRow).Item(sCol)
            Next

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return rowSubTotalValueForRow

    End Function


    ''' <summary>
    ''' Zeroes every summed column so totals start from 0; all other columns keep the new row's
    ''' defaults.
    ''' </summary>
    Private Function GenerateBlankRow(rowRow As DataRow) As DataRow

        Try

            For Each sCol As String In lstColumnsToAdd
                rowRow.Item(sCol) = 0
            Next

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return rowRow

    End Function

    ''' <summary>
    ''' Marks the row as a subtotal: it gets the group value, Sort set to the location so it sits
    ''' above or below its group, IsSubTotal 1 and IsGrandTotal 0. The sub-subtotal columns are
    ''' zeroed only when a subgroup is configured, since only then are they expected in the table.
    ''' Copying the special sort value keeps the row with its group under the descending leading
    ''' key.
    ''' </summary>
    Private Function StoreSubTotalRowInOverallResults(rowSubTotalValueForRow As DataRow, sDivisorValue As Object, lstList As List(Of DataRow), iSpecialSortValue As Integer)

        Try

            rowSubTotalValueForRow.Item(sColumnToGroupBy) = sDivisorValue
            rowSubTotalValueForRow.Item("Sort") = enmSubTotalLocation
            rowSubTotalValueForRow.Item("IsSubTotal") = 1

            If SubColumnToGroupBy <> "" Then
                rowSubTotalValueForRow.Item("IsSubSubTotal") = 0
                rowSubTotalValueForRow.Item("SubSubTotalSort") = 0
            End If

            rowSubTotalValueForRow.Item("IsGrandTotal") = 0
            If rowSubTotalValueForRow.Table.Columns.Contains("ColourCode") Then
                rowSubTotalValueForRow.Item("ColourCode") = enumRowName.SubTotalRows
            End If
            If SpecialSortColumn <> "" Then
                rowSubTotalValueForRow.Item(SpecialSortColumn) = iSpecialSortValue
            End If

            lstList.Add(rowSubTotalValueForRow)

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Marks the row as a sub-subtotal: it gets the group and subgroup values and Sort 0, and
    ''' SubSubTotalSort set to the location so that, among rows with equal Sort and subgroup, it
    ''' falls before or after the detail rows.
    ''' </summary>
    Private Function StoreSubSubTotalRowInOverallResults(rowSubTotalValueForRow As DataRow, sDivisorValue As Object, sSubDivisorValue As Object, lstList As List(Of DataRow), iSpecialSortValue As Integer)

        Try

            rowSubTotalValueForRow.Item(sColumnToGroupBy) = sDivisorValue
            rowSubTotalValueForRow.Item(sSubColumnToGroupBy) = sSubDivisorValue
            rowSubTotalValueForRow.Item("Sort") = 0
            rowSubTotalValueForRow.Item("SubSubTotalSort") = enmSubTotalLocation
            rowSubTotalValueForRow.Item("IsSubTotal") = 0
            rowSubTotalValueForRow.Item("IsSubSubTotal") = 1
            rowSubTotalValueForRow.Item("IsGrandTotal") = 0
            If rowSubTotalValueForRow.Table.Columns.Contains("ColourCode") Then
                rowSubTotalValueForRow.Item("ColourCode") = enumRowName.SubSubTotalRows
            End If
            If SpecialSortColumn <> "" Then
                rowSubTotalValueForRow.Item(SpecialSortColumn) = iSpecialSortValue
            End If

            lstList.Add(rowSubTotalValueForRow)

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Inserts the rows in list order at positions 0, 1, 2 and so on; each row must come from this
    ''' table's NewRow and must not be attached yet.
    ''' </summary>
    Private Function PutFinalResultsIntoDataView(dtvView As DataView, lstList As List(Of DataRow))

        Try

            For iCounter As Integer = 0 To lstList.Count - 1
                Dim rowRow As DataRow = lstList(iCounter)
                dtvView.Table.Rows.InsertAt(rowRow, iCounter)
            Next

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Produces a zeroed row flagged IsGrandTotal 1 and coloured as GrandTotal when the table has
    ''' ColourCode; its group columns keep the new row's defaults.
    ''' </summary>
    Private Function GenerateGrandTotalRow(rowResult As DataRow) As DataRow

        Try

            rowResult = GenerateBlankRow(rowResult)
            rowResult("IsGrandTotal") = 1
            If rowResult.Table.Columns.Contains("ColourCode") Then
                rowResult("ColourCode") = enumRowName.GrandTotal
            End If

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GenerateGrandTotalRow = rowResult

    End Function


    Private Function StoreGrandTotalInFinalResults(rowGrandTotal As DataRow, dtvView As DataView)

        Try
            ' Physical position 0 in the table; the row's IsGrandTotal value of 1 is what GetSort
            ' uses as its first key.
            dtvView.Table.Rows.InsertAt(rowGrandTotal, 0)
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Makes the grid colour rows by ColourCode and assigns one row kind the colour named by the
    ''' ICS_SYSTEM_COLOUR parameter for the given code; call it once per row kind.
    ''' </summary>
    Public Shared Sub ColourSubTotalRows(dgListing As ICSGrid.DBGrid, sColourParamCode As String, eRowName As enumRowName, typConnection As clsConnectionVars)

        Try
            Dim sColour As String = clsParamVar.GetValue(typConnection, "ICS_SYSTEM_COLOUR", ReturnTypes.Code, sColourParamCode, ReturnTypes.Value, False, False)

            dgListing.ColourRows = True
            dgListing.ColourField = "ColourCode"

            ' An empty parameter value falls back to Gray.
            If sColour = "" Then sColour = "Gray"

            ' CStr gives the enum's number, for example "3" for SubSubTotalRows, matching what the
            ' Store methods write into ColourCode.
            dgListing.SetColourValues(CStr(eRowName), sColour)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
