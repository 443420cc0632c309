Imports ICS_Enums

''' <summary>
''' The suite's listing window: a grid of records with a search box, and buttons to select, print,
''' export or close. A form derived from it sets CentralHandler, PrintObject and QueryObject, then
''' calls Initialise: the grid takes the definition named after the form (Name) and ListData runs its
''' query, narrowed by QueryObject.Generate_Where and the search text. SelectRow takes the chosen
''' row's ID.
''' </summary>
Public Class Listing
    Inherits Form

    Protected Friend pnButtons As Panel
    Protected Friend WithEvents btnSelect As Button
    Protected Friend WithEvents btnExport As Button
    Protected Friend WithEvents btnReport As Button
    Protected Friend WithEvents btnExit As Button
    Protected Friend GBoxSearch As GroupBox
    Protected Friend WithEvents txtSearch As TextBox
    Protected Friend WithEvents btnAdvSearch As Button
    Protected Friend WithEvents btnClrAdvSearch As Button
    Protected Friend lstCondition As ListBox
    Public dgListing As ICSGrid.DBGrid
    Protected Friend btnLegend As ICSGrid.LegendButton
    Protected Friend btnLegendAtBottom As ICSGrid.LegendButton

    Private _eMode As enumFormOpeningMode

    Public Property CentralHandler As CentralHandlerLibrary.Handler
    Public Property PrintObject As iPrintInterface
    Public Property QueryObject As ICSGrid.iQueryGeneration
    ''' <summary>When set, ListData finds the rows whose search columns equal the search text, else those that start with it.</summary>
    Public Property ExactMatch As Boolean
    ''' <summary>True once ListData has run.</summary>
    Public Property HasListed As Boolean
    ''' <summary>The ID of the row SelectRow took (0 when none).</summary>
    Public Property ID As Long

    Public Property SearchText As String
        Get
            Return txtSearch.Text
        End Get
        Set(value As String)
            txtSearch.Text = value
        End Set
    End Property

    Public Overridable Property Mode As enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(value As enumFormOpeningMode)
            _eMode = value
            btnSelect.Visible = (value = enumFormOpeningMode.Listbox OrElse value = enumFormOpeningMode.MultipleRecordAmmend)
        End Set
    End Property

    Public Sub New()
        pnButtons = New Panel With {.Dock = DockStyle.Bottom, .Height = 40}
        btnSelect = New Button With {.Text = "Select", .Top = 6, .Left = 616, .Visible = False}
        btnExport = New Button With {.Text = "Export", .Top = 6, .Left = 694}
        btnReport = New Button With {.Text = "Report", .Top = 6, .Left = 772}
        btnExit = New Button With {.Text = "Exit", .Top = 6, .Left = 850}
        pnButtons.Controls.AddRange({btnSelect, btnExport, btnReport, btnExit})
        GBoxSearch = New GroupBox With {.Text = "Search", .Left = 8, .Top = 0, .Width = 914, .Height = 94}
        txtSearch = New TextBox With {.Left = 8, .Top = 16, .Width = 300}
        btnAdvSearch = New Button With {.Text = "Advanced Search", .Left = 680, .Top = 12, .Width = 110}
        btnClrAdvSearch = New Button With {.Text = "Clear Search", .Left = 793, .Top = 12, .Width = 112}
        lstCondition = New ListBox With {.Left = 680, .Top = 38, .Width = 225, .Height = 50}
        GBoxSearch.Controls.AddRange({txtSearch, btnAdvSearch, btnClrAdvSearch, lstCondition})
        dgListing = New ICSGrid.DBGrid With {.Left = 8, .Top = 94, .Width = 914, .Height = 358, .ReadOnly = True}
        btnLegend = New ICSGrid.LegendButton With {.Text = "Legend", .Top = 6, .Left = 8}
        btnLegendAtBottom = New ICSGrid.LegendButton With {.Text = "Legend", .Top = 6, .Left = 86, .Visible = False}
        pnButtons.Controls.AddRange({btnLegend, btnLegendAtBottom})
        Controls.AddRange({dgListing, GBoxSearch, pnButtons})
    End Sub

    ''' <summary>Builds the grid from the definition named after the form, then lists its rows.</summary>
    Public Overridable Sub Initialise()
        If CentralHandler IsNot Nothing AndAlso CentralHandler.DatabaseObject IsNot Nothing Then
            dgListing.InitialiseGrid(Name, CentralHandler.DatabaseObject, CentralHandler)
        End If
        ListData()
    End Sub

    ''' <summary>Runs the grid's query, narrowed by the derived form's condition and the search text.</summary>
    Public Sub ListData()
        Dim parts As New List(Of String)
        If QueryObject IsNot Nothing Then
            Dim sWhere = QueryObject.Generate_Where()
            If Not String.IsNullOrWhiteSpace(sWhere) Then parts.Add("(" & sWhere & ")")
        End If
        Dim sText = txtSearch.Text.Trim
        If sText <> "" AndAlso CentralHandler IsNot Nothing AndAlso CentralHandler.DatabaseObject IsNot Nothing Then
            Dim ors As New List(Of String)
            For Each col In SearchColumns()
                If ExactMatch Then
                    ors.Add("[" & col & "] = " & CentralHandler.DatabaseObject.Str2SQL(sText))
                Else
                    ors.Add("[" & col & "] LIKE " & CentralHandler.DatabaseObject.Str2SQL(sText.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") & "%"))
                End If
            Next
            If ors.Count > 0 Then parts.Add("(" & String.Join(" OR ", ors) & ")")
        End If
        dgListing.QueryWhere = String.Join(" AND ", parts)
        dgListing.RefreshData()
        HasListed = True
    End Sub

    ''' <summary>The grid's default search columns; the first shown column when none is marked.</summary>
    Private Function SearchColumns() As List(Of String)
        Dim lst As New List(Of String)
        If dgListing.GridColumnInfo Is Nothing Then Return lst
        For Each info In dgListing.GridColumnInfo
            If info.IsDefaultSearch Then lst.Add(info.DBFieldName)
        Next
        If lst.Count = 0 Then
            For Each info In dgListing.GridColumnInfo
                If info.ColWidth > 0 Then
                    lst.Add(info.DBFieldName)
                    Exit For
                End If
            Next
        End If
        Return lst
    End Function

    ''' <summary>Takes the current row's ID and closes the listing with OK.</summary>
    Public Sub SelectRow()
        If dgListing.Rows_Count = 0 OrElse dgListing.ColIndex("ID") < 0 Then Return
        Dim iRow = Math.Max(dgListing.CurrentRowIndex, 0)
        ID = CLng(Val(Convert.ToString(dgListing.Item(iRow, dgListing.ColIndex("ID")))))
        DialogResult = DialogResult.OK
        If Modal OrElse Visible Then Close()
    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
        If HasListed Then ListData()
    End Sub

    Private Sub btnClrAdvSearch_Click(sender As Object, e As EventArgs) Handles btnClrAdvSearch.Click
        txtSearch.Text = ""
        lstCondition.Items.Clear()
        ListData()
    End Sub

    Private Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        SelectRow()
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub btnReport_Click(sender As Object, e As EventArgs) Handles btnReport.Click
        If PrintObject IsNot Nothing Then PrintObject.Print(Me, dgListing, enumPaperLayoutType.PL_Landscape, CentralHandler)
    End Sub

    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        Using dlg As New SaveFileDialog With {.Filter = "CSV (*.csv)|*.csv", .FileName = Text & ".csv"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then clsExportClass.ExportFileCommaDelimited(dgListing, dlg.FileName, True, True, False)
        End Using
    End Sub
End Class
