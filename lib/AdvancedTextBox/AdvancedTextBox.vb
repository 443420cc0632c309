''' <summary>
''' Lookup box: the user types a code (or description) and, on leaving the box, the record's
''' iGetDetails object (DetailsObject) finds it and fills ID, Code and Description. PopulateDetails
''' shows the record whose ID is set; LookupCode finds what was typed, or lets the user pick it from
''' the browse list (the listing form of MenuName, or ParamName's rows). What the box shows follows Mode.
''' </summary>
Public Class AdvancedTextBox
    Inherits BaseTextBox

    Private _lID As Long
    Private _sCode As String = ""
    Private _sDescription As String = ""
    Private _eMode As DisplayMode = DisplayMode.CodeOnly
    Private ReadOnly _conditions As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public Property DetailsObject As iGetDetails
    Public Property CentralHandler As CentralHandlerLibrary.Handler
    Public Property SearchField1Value As String = ""
    Public Property SearchField2Value As String = ""
    Public Property BrowseButton As Button
    Public Property BrowseButtonExist As Boolean
    Public Property AlwaysExactMatch As Boolean
    Public Property DisableMoveToNextField As Boolean
    Public Property DoNotBrowseEmpty As Boolean
    Public Property SuppressLookup As Boolean
    Public Property MenuName As String = ""
    Public Property ParamName As String = ""
    Public Property NumericValue As Double

    ''' <summary>Raised when the box's ID changes.</summary>
    Public Event ID_Changed As EventHandler

    Public Property Mode As DisplayMode
        Get
            Return _eMode
        End Get
        Set(value As DisplayMode)
            _eMode = value
            ShowRecord()
        End Set
    End Property

    ''' <summary>The record's ID. Setting it only records it: PopulateDetails then shows that record.</summary>
    Public Property ID As Long
        Get
            Return _lID
        End Get
        Set(value As Long)
            SetID(value)
        End Set
    End Property

    Private Sub SetID(lID As Long)
        If lID = _lID Then Return
        _lID = lID
        RaiseEvent ID_Changed(Me, EventArgs.Empty)
    End Sub

    Public Property Code As String
        Get
            Return _sCode
        End Get
        Set(value As String)
            _sCode = If(value, "")
        End Set
    End Property

    Public Property Description As String
        Get
            Return _sDescription
        End Get
        Set(value As String)
            _sDescription = If(value, "")
        End Set
    End Property

    ''' <summary>
    ''' Values the browse list's query takes: a key of the form %NAME% fills that placeholder of the
    ''' listing's SQL; other keys (such as LOCK_PRODUCT) tell the listing how to search.
    ''' </summary>
    Public Property SearchCondition(sKey As String) As Object
        Get
            Dim oValue As Object = Nothing
            _conditions.TryGetValue(sKey, oValue)
            Return oValue
        End Get
        Set(value As Object)
            _conditions(sKey) = value
        End Set
    End Property

    ''' <summary>
    ''' Finds the record through DetailsObject by ID, code or description. On exactly one match the
    ''' box takes its ID, code and description; otherwise the typed text stays and ID becomes 0 (a
    ''' search by ID keeps it).
    ''' </summary>
    Public Function Lookup(eSearch As eSearchField) As Boolean
        If SuppressLookup Then Return False
        If DetailsObject Is Nothing AndAlso (ParamName = "" OrElse CentralHandler Is Nothing) Then Return False
        Dim lID = _lID
        Dim sCode = _sCode
        Dim sDescription = _sDescription
        If If(DetailsObject Is Nothing, GetParamDetails(lID, sCode, sDescription, eSearch), DetailsObject.GetDetails(lID, sCode, sDescription, SearchField1Value, SearchField2Value, eSearch, CentralHandler)) Then
            _sCode = If(sCode, "")
            _sDescription = If(sDescription, "")
            SetID(lID)
            ShowRecord()
            Return True
        End If
        If eSearch <> eSearchField.ID Then SetID(0)
        Return False
    End Function

    ''' <summary>
    ''' A box with ParamName and no DetailsObject looks its record up among the [Param] rows of that
    ''' list, by ID, Code or Description; True only for exactly one match.
    ''' </summary>
    Private Function GetParamDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, eSearch As eSearchField) As Boolean
        Try
            Dim dbc = CentralHandler.DatabaseObject
            Dim sSQL As String = "SELECT [ID], [Code], [Description] FROM [Param] WHERE [Param] = @ParamName AND "
            Dim oValue As Object
            Select Case eSearch
                Case eSearchField.ID : sSQL &= "[ID] = @Value" : oValue = lID
                Case eSearchField.Code : sSQL &= "[Code] = @Value" : oValue = sCode
                Case Else : sSQL &= "[Description] = @Value" : oValue = sDescription
            End Select
            Dim dtsParam As DataSet = dbc.GetDataSet(sSQL, New Hashtable From {{"@ParamName", ParamName}, {"@Value", oValue}})
            If dtsParam Is Nothing OrElse dtsParam.Tables.Count = 0 Then Throw dbc.GetErrorException
            If dtsParam.Tables(0).Rows.Count <> 1 Then Return False
            With dtsParam.Tables(0).Rows(0)
                lID = CLng(.Item("ID"))
                sCode = .Item("Code").ToString
                sDescription = .Item("Description").ToString
            End With
            Return True
        Catch ex As Exception
            CentralHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows the record whose ID is lID (when given) or the box's ID. When nothing has that ID the
    ''' box is cleared and keeps the ID, so the caller can tell a saved record that has gone.
    ''' </summary>
    Public Sub PopulateDetails(Optional lID As Long = 0)
        If lID > 0 Then SetID(lID)
        If _lID > 0 AndAlso Lookup(eSearchField.ID) Then Return
        _sCode = ""
        _sDescription = ""
        ShowRecord()
    End Sub

    ''' <summary>
    ''' Finds the record the box's text names (by code, or by description in that mode). Unless it
    ''' matches exactly one record, or always when bAlwaysBrowse is set, the browse list opens on
    ''' the text and the record picked there is taken. Returns whether the box holds a record.
    ''' </summary>
    Public Function LookupCode(Optional bAlwaysBrowse As Boolean = False) As Boolean
        Dim sText = Text.Trim
        If Not bAlwaysBrowse AndAlso sText <> "" Then
            If _eMode = DisplayMode.DescriptionOnly Then
                _sDescription = sText
                If Lookup(eSearchField.Description) Then Return True
            Else
                _sCode = sText
                If Lookup(eSearchField.Code) Then Return True
            End If
        End If
        If sText = "" AndAlso DoNotBrowseEmpty AndAlso Not bAlwaysBrowse Then Return False
        Dim lPicked = Browse(sText, bAlwaysBrowse)
        If lPicked > 0 Then
            PopulateDetails(lPicked)
            Return _lID > 0
        End If
        Return False
    End Function

    ''' <summary>
    ''' Opens the listing form of MenuName (through the application object) on sText, with the
    ''' search conditions set, and returns the ID picked there (0 when none or no list is at hand).
    ''' A box with ParamName and no MenuName browses that list's rows instead (BrowseParam).
    ''' </summary>
    Private Function Browse(sText As String, bAlwaysBrowse As Boolean) As Long
        If MenuName = "" AndAlso ParamName <> "" AndAlso CentralHandler IsNot Nothing Then Return BrowseParam(sText, bAlwaysBrowse)
        If MenuName = "" OrElse CentralHandler Is Nothing OrElse CentralHandler.ApplicationObject Is Nothing Then Return 0
        Dim frmListing As Object = CentralHandler.ApplicationObject.GetMenuForm(MenuName, False)
        If frmListing Is Nothing Then Return 0
        Dim objVariables As Object = frmListing.dgListing.SQLVariables
        For Each kvpCondition In _conditions
            objVariables(kvpCondition.Key) = Convert.ToString(kvpCondition.Value)
        Next
        frmListing.SearchText = sText
        frmListing.ExactMatch = AlwaysExactMatch AndAlso Not bAlwaysBrowse
        frmListing.ListData()
        If frmListing.ID < 1 Then frmListing.ShowDialog(FindForm())
        Return CLng(frmListing.ID)
    End Function

    ''' <summary>
    ''' Lists the [Param] rows of ParamName whose code or description starts with sText (all of them
    ''' when bAlwaysBrowse) in a list box of their own, and returns the ID of the row the user
    ''' selects (0 when none or cancelled).
    ''' </summary>
    Private Function BrowseParam(sText As String, bAlwaysBrowse As Boolean) As Long
        Try
            Dim dbc = CentralHandler.DatabaseObject
            Dim sSQL As String = "SELECT [ID], [Code], [Description] FROM [Param] WHERE [Param] = @ParamName"
            If Not bAlwaysBrowse AndAlso sText <> "" Then sSQL &= " AND ([Code] LIKE @Text OR [Description] LIKE @Text)"
            Dim dtsParam As DataSet = dbc.GetDataSet(sSQL & " ORDER BY [Code]", New Hashtable From {{"@ParamName", ParamName}, {"@Text", sText & "%"}})
            If dtsParam Is Nothing OrElse dtsParam.Tables.Count = 0 Then Throw dbc.GetErrorException
            Using frmList As New Form With {.Name = "frmParamListbox", .Text = ParamName, .Size = New Size(420, 360), .StartPosition = FormStartPosition.CenterParent}
                Dim dgvRows As New DataGridView With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False, .ReadOnly = True, .AllowUserToAddRows = False, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
                dgvRows.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "Code", .HeaderText = "Code"})
                dgvRows.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "Description", .HeaderText = "Description", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
                dgvRows.DataSource = dtsParam.Tables(0)
                Dim btnSelect As New Button With {.Name = "btnSelect", .Text = "Select", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
                AddHandler dgvRows.CellDoubleClick, Sub() btnSelect.PerformClick()
                frmList.Controls.AddRange({dgvRows, btnSelect})
                frmList.AcceptButton = btnSelect
                If frmList.ShowDialog(FindForm()) <> DialogResult.OK OrElse dgvRows.CurrentRow Is Nothing Then Return 0
                Return CLng(CType(dgvRows.CurrentRow.DataBoundItem, DataRowView)("ID"))
            End Using
        Catch ex As Exception
            CentralHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return 0
        End Try
    End Function

    ''' <summary>True when the box is empty with no record, or shows exactly the record it holds.</summary>
    Public Function IsExactMatch() As Boolean
        If Text.Trim = "" Then Return _lID = 0
        Return _lID > 0 AndAlso Text = RecordText()
    End Function

    Private Function RecordText() As String
        Select Case _eMode
            Case DisplayMode.ID : Return If(_lID > 0, _lID.ToString(), "")
            Case DisplayMode.DescriptionOnly : Return _sDescription
            Case DisplayMode.CodeAndDescription : Return If(_sCode = "" AndAlso _sDescription = "", "", "[" & _sCode & "] " & _sDescription)
            Case Else : Return _sCode
        End Select
    End Function

    Private Sub ShowRecord()
        MyBase.Text = RecordText()
    End Sub

    ''' <summary>Leaving the box looks up what was typed, by code (or description in that mode).</summary>
    Protected Overrides Sub OnValidating(e As System.ComponentModel.CancelEventArgs)
        MyBase.OnValidating(e)
        If Not Modified Then Return
        Modified = False
        Dim sText = Text.Trim
        If sText = "" Then
            SetID(0)
            _sCode = ""
            _sDescription = ""
            Return
        End If
        If _eMode = DisplayMode.ID AndAlso Long.TryParse(sText, Nothing) Then
            PopulateDetails(CLng(sText))
        Else
            LookupCode(False)
        End If
    End Sub
End Class
