' Builds an editing screen for the client preference fields of one group and saves it through a
' shared routine. Set GroupName, GroupNameID, Mode and SelectedClientPref before the form loads,
' because Load reads them. In edit mode with a positive group ID, Load runs LoadClientPreferences.
' That method queries the active fields, passes them to GenerateDynamicFields to build one row of
' controls each, and then calls LoadDataToForm to fill those controls with stored values. Every
' generated control is named or tagged with its field code, and that code links generation,
' loading, browsing and the tooltip and details menu.
Imports ICS_Enums
Imports ManageParameters
Imports CommonLibrary
Imports DBConnector

''' <summary>
''' Each row holds a description label, a value textbox, a browse button, Hide and Mandatory
''' checkboxes and a notes label, all laid over a striped background panel.
''' </summary>
Public Class frmClientPreferences

    '---------------------------------------------------------------------------------------------------------------
    '   Control Name            :   frmClientPreferences
    '   Control Type            :   FORM
    '   Created                 :   28/01/2014
    '---------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------
    '   VARIABLES AND OBJECTS USED IN FORM
    '---------------------------------------------------------------------------------------------------------------
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Shown in lblName by InitialiseForm.
    ''' </summary>
    Private _sGroupName As String = ""
    ''' <summary>
    ''' Both queries filter on this key, and Load builds fields only when it is above zero.
    ''' </summary>
    Private _lGroupNameID As Long
    Private _eMode As enumFormOpeningMode
    Private _typClientPreferences As cls_ClientPreferences = New cls_ClientPreferences
    ''' <summary>
    ''' One ToolTip instance serves every generated description label, and SetToolTip gives each
    ''' label its own text.
    ''' </summary>
    Private _ttpDisplayNotes As New ToolTip
    ''' <summary>
    ''' Fields 23 to 28 hold only the most recently created control of each kind while
    ''' GenerateDynamicFields runs. Earlier rows are reached later by name through pnlControls, not
    ''' through these fields.
    ''' </summary>
    Private _lblDisplay As Label
    Private _txtTextBox As AdvancedTextBox.AdvancedTextBox
    Private _btnBrowse As Button
    Private _chkHide As AdvancedTextBox.StdCheckBox
    Private _chkMandatory As AdvancedTextBox.StdCheckBox
    Private _lblNotes As Label
    ''' <summary>
    ''' LoadDataToForm refills this list with one entry per stored row for the group. It clears the
    ''' list first, so reloading after a save does not duplicate entries.
    ''' </summary>
    Public glCurrentValues As List(Of cls_ClientPreferences) = New List(Of cls_ClientPreferences)
    ''' <summary>
    ''' The row whose Code equals this value is painted DodgerBlue and scrolled into view on load.
    ''' An empty value matches no row unless a field has an empty code.
    ''' </summary>
    Public SelectedClientPref As String = ""
    ''' <summary>
    ''' Stays Nothing when no generated row matches SelectedClientPref, which skips the scroll on
    ''' load.
    ''' </summary>
    Private _SelectedLabel As Label
    '---------------------------------------------------------------------------------------------------------------
    '   SUBROUTINE_NAME         :   Sub New
    '   DESCRIPTION             :   Builds a new frmClientPreferences form
    '---------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New()
        ' Every handler in the form reports errors through this connection's handler, so it is
        ' stored before anything else runs.
        _typConnection = typConnection

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    '---------------------------------------------------------------------------------------------------------------
    '   SUBROUTINE_NAME         :   Mode - ReadWrite 
    '   DESCRIPTION             :   Gets or sets the form's mode
    '---------------------------------------------------------------------------------------------------------------
    Public Property Mode As enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(ByVal value As enumFormOpeningMode)
            ' Setting the mode also renames the form and sets its caption. A value outside the
            ' three cases below changes the mode only.
            _eMode = value

            Select Case _eMode
                Case enumFormOpeningMode.FormMode_VIEW
                    Name = "frmClientPreferences_View"
                    Text = "Client Preferences - View"

                Case enumFormOpeningMode.FormMode_EDIT
                    Name = "frmClientPreferences_Edit"
                    Text = "Client Preferences - Edit"

                Case enumFormOpeningMode.FormMode_ENTRY
                    Name = "frmClientPreferences_Entry"
                    Text = "Client Preferences - Entry"

            End Select
        End Set
    End Property


    '---------------------------------------------------------------------------------------------------------------
    '   SUBROUTINE_NAME         :   GroupNameID - ReadWrite 
    '   DESCRIPTION             :   Gets or sets the group name ID
    '---------------------------------------------------------------------------------------------------------------
    Public Property GroupNameID As Long
        Get
            Return _lGroupNameID
        End Get
        Set(ByVal value As Long)
            _lGroupNameID = value
        End Set
    End Property

    Public Property GroupName As String
        Get
            Return _sGroupName
        End Get
        Set(ByVal value As String)
            _sGroupName = value
        End Set
    End Property

    '---------------------------------------------------------------------------------------------------------------
    '   SUBROUTINE_NAME         :   InitialiseForm
    '   DESCRIPTION             :   Sets all default form values
    '---------------------------------------------------------------------------------------------------------------
    Private Sub InitialiseForm()
        Try
            ' GroupName must be set before Load, or the label shows an empty string.
            lblName.Text = _sGroupName

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------------------------------
    '   SUBROUTINE_NAME         :   frmClientPreferences_Load
    '   DESCRIPTION             : 	firing the initialise form subroutine when the class is called during runtime.
    '---------------------------------------------------------------------------------------------------------------      
    Private Sub frmClientPreferences_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            InitialiseForm()

            ' Only edit mode with a positive group ID builds any fields. In view or entry mode the
            ' panel stays empty.
            If Mode = enumFormOpeningMode.FormMode_EDIT And _lGroupNameID > 0 Then
                LoadClientPreferences()
            End If

            ' Runs after the rows are built, so ScrollControlIntoView can find the highlighted
            ' label inside pnlControls.
            pnlControls.Select()
            If _SelectedLabel IsNot Nothing Then
                pnlControls.ScrollControlIntoView(_SelectedLabel)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Stacks one row per dataset row down pnlControls, and lTop grows by each row's outer panel
    ''' height. It expects the columns Code, Description, ID, TextField1 to TextField4, Numfield2,
    ''' UserID, LastUpdated and ClientPrefLastUpdated.
    ''' </summary>
    Private Sub GenerateDynamicFields(ByVal dtsDataset As DataSet)
        Try
            Dim lTop As Long = 0
            Dim sCode As String = ""
            Dim sTextfield1 As String = ""
            Dim sReferenceTableCode As String = ""
            Dim sToolTipText As String = ""
            Dim clr As Drawing.Color
            Dim lPanelWidth As Integer = 0

            With dtsDataset.Tables(0)

                For i As Integer = 0 To .Rows.Count - 1

                    ' Zebra striping: odd rows (1, 3, 5, and so on) get near-white 251,251,251,
                    ' and even rows stay transparent. The selected row then overrides either
                    ' colour.
                    If i Mod 2 <> 0 Then
                        clr = Drawing.Color.FromArgb(251, 251, 251)
                    Else
                        clr = Drawing.Color.Transparent
                    End If

                    sCode = .Rows(i)("Code").ToString

                    If sCode = SelectedClientPref Then
                        clr = Drawing.Color.DodgerBlue
                    End If

                    _lblDisplay = New Label
                    With _lblDisplay
                        .Left = 0
                        .TextAlign = ContentAlignment.MiddleRight
                        .Top = lTop + 1
                        .Width = 200
                        .Height = 28
                    End With

                    If sCode = SelectedClientPref Then
                        _SelectedLabel = _lblDisplay
                    End If
                    ' The ampersand is doubled because a Label treats a single & as a mnemonic
                    ' prefix. "R&D" would otherwise display as "RD" with an underlined D.
                    _lblDisplay.Text = .Rows(i)("Description").ToString.Replace("&", "&&")
                    ' The PARAM ID kept in Tag is what the context menu later uses to fetch the
                    ' field's full details.
                    _lblDisplay.Tag = .Rows(i)("ID")
                    AddHandler _lblDisplay.MouseDown, AddressOf lblDisplay_MouseDown
                    _lblDisplay.BackColor = clr

                    pnlControls.Controls.Add(_lblDisplay)

                    ' These delays are set on the shared tooltip for every row, but the values
                    ' never vary, so the last assignment has the same effect as the first.
                    _ttpDisplayNotes.AutoPopDelay = 100000
                    _ttpDisplayNotes.InitialDelay = 1
                    ' ClientPrefLastUpdated is never null here because the query substitutes
                    ' 1900-01-01 for it. GetTooltipText treats that value as "never updated".
                    sToolTipText = GetTooltipText(.Rows(i)("Code").ToString, .Rows(i)("TextField2").ToString, .Rows(i)("UserID").ToString, .Rows(i)("LastUpdated"), .Rows(i)("ClientPrefLastUpdated"))
                    _ttpDisplayNotes.SetToolTip(_lblDisplay, sToolTipText)


                    _txtTextBox = New AdvancedTextBox.AdvancedTextBox
                    With _txtTextBox
                        ' LoadDataToForm and btnBrowse_Click find this textbox through the name
                        ' "txtDefault_" plus the code. Two rows sharing a code would give two
                        ' controls the same name.
                        .Name = "txtDefault_" & sCode
                        .CentralHandler = _typConnection.chlHandler
                        ' The label is 200 wide plus a 10-pixel gap, so every textbox starts at x
                        ' = 210.
                        .Left = _lblDisplay.Left + _lblDisplay.Width + 5 + 5                'dynamically set the left position of the textboxes
                        .Top = lTop + 6                                                     'dynamically set the Top position of the textboxes
                        .Height = 15                                                        'dynamically set the Height position of the textboxes
                        .Tag = "DEFAULT_" & sCode
                        .Width = 180
                    End With

                    sTextfield1 = .Rows(i)("TextField1").ToString                                                        'extracting textfield from dataset
                    ' A positive Numfield2 means the field is backed by a reference table. Val
                    ' returns 0 for empty or non-numeric text, so those rows bind to a parameter
                    ' instead.
                    If Val(.Rows(i)("Numfield2").ToString) > 0 Then                                                            'check the reference table field
                        Dim typParam As cls_Param = _typConnection.prmParameters.GetParamClass("REFERENCE_TABLE", CLng(Val(.Rows(i)("Numfield2").ToString)))     'fetch data from parameter
                        sReferenceTableCode = typParam.TextField5                                                             'Does a check to confirm which type of searchable dropdown is to be used
                        ' The reference table ID is stored under this search key. LoadDataToForm
                        ' reads it back to fetch the display text for a stored ID.
                        _txtTextBox.SearchCondition("%REFERENCE_TABLE_ID%") = typParam.ID
                        _txtTextBox.DetailsObject = New clsReferenceTable(typParam.ID, _typConnection)
                    Else
                        sReferenceTableCode = ""
                    End If

                    ' A textbox is bound either to a menu or to the parameter named in TextField1.
                    ' A reference table whose TextField5 is empty falls back to ParamName, while
                    ' its SearchCondition and DetailsObject stay set.
                    If sReferenceTableCode <> "" Then
                        _txtTextBox.MenuName = sReferenceTableCode
                    Else
                        _txtTextBox.ParamName = sTextfield1
                    End If

                    pnlControls.Controls.Add(_txtTextBox)

                    _btnBrowse = New Button
                    With _btnBrowse
                        ' The browse button sits 3 pixels right of the 180-wide textbox, at x =
                        ' 393.
                        .Left = _txtTextBox.Left + _txtTextBox.Width + 3
                        .Top = lTop + 6
                        .Width = 24
                        .Height = 20
                        .Text = "..."
                        ' btnBrowse_Click strips this 7-character "BROWSE_" prefix to recover the
                        ' field code.
                        .Tag = "BROWSE_" & sCode
                    End With
                    AddHandler _btnBrowse.Click, AddressOf btnBrowse_Click
                    pnlControls.Controls.Add(_btnBrowse)

                    ' add checkbox hide field
                    _chkHide = New AdvancedTextBox.StdCheckBox
                    With _chkHide
                        ' LoadDataToForm finds this checkbox by this name to set its checked
                        ' state.
                        .Name = "chkHide_" & sCode
                        .Left = _btnBrowse.Left + _btnBrowse.Width + 5 + 5
                        .Top = lTop + 1
                        .Text = "Hide"
                        .TextAlign = ContentAlignment.MiddleLeft
                        .Width = 110
                        .Height = 30
                        .Tag = "HIDE_" & sCode
                    End With
                    _chkHide.Tag = "HIDE_" & dtsDataset.Tables(0).Rows(i)("Code").ToString

                    ' A non-empty TextField3 replaces the default "Hide" caption, and TextField4
                    ' does the same for "Mandatory" below. Ampersands are doubled for the same
                    ' mnemonic reason as the label.
                    If dtsDataset.Tables(0).Rows(i)("TextField3").ToString <> "" Then
                        _chkHide.Text = dtsDataset.Tables(0).Rows(i)("TextField3").ToString.Replace("&", "&&")
                    End If
                    _chkHide.BackColor = clr
                    pnlControls.Controls.Add(_chkHide)

                    ' add checkbox mandatory field
                    _chkMandatory = New AdvancedTextBox.StdCheckBox
                    With _chkMandatory
                        .Name = "chkMandatory_" & sCode
                        .Left = _chkHide.Left + _chkHide.Width + 5 + 5
                        .Top = lTop + 1
                        .Text = "Mandatory"
                        .TextAlign = ContentAlignment.MiddleLeft
                        .Width = 110
                        .Height = 30
                        .Tag = "MANDATORY_" & sCode
                    End With
                    If dtsDataset.Tables(0).Rows(i)("TextField4").ToString <> "" Then
                        _chkMandatory.Text = dtsDataset.Tables(0).Rows(i)("TextField4").ToString.Replace("&", "&&")
                    End If

                    _chkMandatory.BackColor = clr
                    pnlControls.Controls.Add(_chkMandatory)

                    ' add label notes field
                    _lblNotes = New Label
                    With _lblNotes
                        .Left = _chkMandatory.Left + _chkMandatory.Width + 5 + 5
                        .TextAlign = ContentAlignment.MiddleLeft
                        .Top = lTop + 1
                        ' The notes label sizes itself up to 480 by 200 pixels, so long notes wrap
                        ' and can make this row taller than the 28 to 30 pixels of the other
                        ' controls.
                        .AutoSize = True
                        .MaximumSize = New Drawing.Size(480, 200)
                    End With
                    _lblNotes.Text = dtsDataset.Tables(0).Rows(i)("TextField2").ToString.Replace("&", "&&")

                    _lblNotes.BackColor = clr
                    pnlControls.Controls.Add(_lblNotes)

                    ' The outer panel spans from x = 0 to the right edge of the notes label. Its
                    ' height is the tallest control plus 2. For example, notes that wrap to 45
                    ' pixels give a 47-pixel row, and the next row starts 47 lower.
                    Dim pnlWithBorder As New Panel
                    With pnlWithBorder
                        .Top = _lblDisplay.Top - 1
                        .Left = 0
                        .Width = _lblNotes.Right
                        Dim iControlHeight As Integer = _lblDisplay.Height
                        If _chkHide.Height > iControlHeight Then
                            iControlHeight = _chkHide.Height
                        End If
                        If _chkMandatory.Height > iControlHeight Then
                            iControlHeight = _chkMandatory.Height
                        End If
                        If _lblNotes.Height > iControlHeight Then
                            iControlHeight = _lblNotes.Height
                        End If
                        .Height = iControlHeight + 2
                        If sCode = SelectedClientPref Then
                            .BackColor = Drawing.Color.DodgerBlue
                        Else
                            .BackColor = clr
                        End If
                    End With
                    pnlControls.Controls.Add(pnlWithBorder)
                    ' SendToBack keeps the panel behind the row's controls, which sit directly in
                    ' pnlControls rather than inside this panel.
                    pnlWithBorder.SendToBack()
                    ' Every row reuses the names pnlOuter and pnlInner, so these names cannot
                    ' single out one row.
                    pnlWithBorder.Name = "pnlOuter"

                    Dim pnlBackColor As New Panel()

                    ' The inner panel is inset by one pixel on every side of the outer panel.
                    pnlBackColor.Top = 1
                    pnlBackColor.Left = 1
                    pnlBackColor.Width = pnlWithBorder.Width - 2
                    pnlBackColor.Height = pnlWithBorder.Height - 2
                    pnlBackColor.BackColor = clr

                    pnlWithBorder.Controls.Add(pnlBackColor)
                    pnlBackColor.Name = "pnlInner"
                    ' Tracks the widest row so that all rows can be given one common width after
                    ' the loop.
                    If pnlWithBorder.Right > lPanelWidth Then
                        lPanelWidth = pnlWithBorder.Right
                    End If

                    ' The next row begins directly under this one, with no gap.
                    lTop += pnlWithBorder.Height
                Next
            End With
            clr = Nothing
            ' Make all panels controls as wide as the largest
            For Each ctlControl As Control In pnlControls.Controls
                If TypeOf ctlControl Is Panel Then

                    ctlControl.Width = lPanelWidth + 2
                    For Each ctlPControl As Control In ctlControl.Controls
                        If TypeOf ctlPControl Is Panel Then
                            ctlPControl.Width = ctlControl.Width - 2
                        End If
                    Next
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a multi-line tooltip from the code, the notes, who last updated the parameter and
    ''' when, and when the value was last updated if ever. If an exception occurs, whatever text was
    ''' built before it is still returned.
    ''' </summary>
    Public Function GetTooltipText(ByVal sCode As String, ByVal sDesc As String, ByVal sUserID As String, ByVal dtParamLastUpdated As Date, ByRef dtClientPrefLastUpdated As Date) As String
        Dim sText As String = String.Empty
        Try
            Dim sUserName As String = ""

            sText = sCode
            sText += vbCrLf
            If sDesc <> "" Then
                ' Each pair of line breaks is collapsed once. Three consecutive breaks become two,
                ' not one, because Replace works on non-overlapping pairs.
                sText += sDesc.Replace(vbCrLf & vbCrLf, vbCrLf)
                sText += vbCrLf
            End If
            ' The user name is looked up only for a positive numeric ID. An empty ID gives 0
            ' through Val, and an empty name falls back to the date-only wording.
            If Val(sUserID) > 0 Then
                sUserName = clsCommonFunctions.GetUserNameText(sUserID, _typConnection)
                If sUserName <> "" Then
                    sText &= "Param updated by " & sUserName & " on "
                    sText &= dtParamLastUpdated.ToString
                Else
                    sText &= "Param updated on " & dtParamLastUpdated.ToString
                End If
            Else
                sText &= "Param updated on " & dtParamLastUpdated.ToString
            End If

            ' Year 1900 matches the ISNULL default in LoadClientPreferences. A field with no
            ' stored value therefore gets no "Value updated" line.
            If dtClientPrefLastUpdated.Year > 1900 Then
                sText += vbCrLf
                sText &= "Value updated on " & dtClientPrefLastUpdated.ToString
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sText
    End Function

    ''' <summary>
    ''' Queries the active client preference fields of this group, ordered by Description, which
    ''' sets the on-screen row order. The LEFT JOIN keeps fields that have no stored value yet.
    ''' </summary>
    Private Sub LoadClientPreferences()
        Try
            Dim strSQL As String = ""

            strSQL = "SELECT [PARAM].* "
            strSQL &= " ,ISNULL(CP.LastUpdated,'19000101') AS ClientPrefLastUpdated "
            strSQL &= " FROM [PARAM] "
            strSQL &= " LEFT JOIN [ClientPreferences] CP "
            ' The type name goes through Str2SQL for quoting, while the group ID is concatenated
            ' as a number.
            strSQL &= "    ON CP.FieldName = [PARAM].Code AND [PARAM].[PARAM] = " & _typConnection.dbcConnector.Str2SQL("CLIENT_PREFERENCES_FIELDS")
            strSQL &= " WHERE [PARAM].[PARAM] = " & _typConnection.dbcConnector.Str2SQL("CLIENT_PREFERENCES_FIELDS")
            strSQL &= " AND [PARAM].[Numfield1] = " & _lGroupNameID & " AND [PARAM].[Active] = 1  "
            strSQL &= " ORDER BY [PARAM].[Description] "

            Dim dtsDataset As DataSet = _typConnection.dbcConnector.GetDataSet(strSQL)         'get dataset of param table
            ' Fields are built only when the dataset has rows. An empty result builds nothing, and
            ' LoadDataToForm still runs in every case that does not throw.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    GenerateDynamicFields(dtsDataset)
            End Select

            LoadDataToForm()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Re-reads the group's stored values, rebuilds glCurrentValues, and pushes each row into the
    ''' controls whose names carry that row's FieldName. Rows without a matching control are still
    ''' added to the list. Both initial loading and each successful save call this method.
    ''' </summary>
    Private Sub LoadDataToForm()
        ' Declared outside the loop, so it ends up holding the LastUpdated value of the last row
        ' that has one. If no row has one, it keeps Date's default value when formatted.
        Dim dtLastUpdated As Date
        Try
            Dim strSQL As String = ""

            strSQL = clsClientPreferences.GetSQL_ClientPreferences(_typConnection, " WHERE [GroupNameID] = " & _lGroupNameID, True)
            Dim dtsClientPreferences As DataSet = _typConnection.dbcConnector.GetDataSet(strSQL)
            glCurrentValues.Clear()
            Dim ctlControl As Control
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsClientPreferences)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsClientPreferences.Tables(0)
                        For i As Integer = 0 To .Rows.Count - 1

                            Dim typClientPreferences As cls_ClientPreferences = clsClientPreferences.Populate_ClientPreferences(dtsClientPreferences, _typConnection, i)

                            glCurrentValues.Add(typClientPreferences)

                            ctlControl = clsCommonFunctions.GetControlByName("txtDefault_" & .Rows(i)("FieldName").ToString, pnlControls, _typConnection)
                            If Not IsNothing(ctlControl) Then
                                Dim txtDefaultValue As AdvancedTextBox.AdvancedTextBox = ctlControl
                                ' Val turns empty or null text into 0, so a field with no stored
                                ' default gets ID 0.
                                txtDefaultValue.ID = CLng(Val(.Rows(i)("DefaultID").ToString))
                                ' The display text is filled according to the binding. A parameter
                                ' binding uses PopulateDetails. A menu binding uses the reference
                                ' table ID stored in SearchCondition. With neither, a non-zero ID
                                ' is shown as raw text.
                                If txtDefaultValue.ParamName <> "" Then
                                    txtDefaultValue.PopulateDetails(0)
                                ElseIf txtDefaultValue.MenuName <> "" Then
                                    Dim lReferenceTableID As Long = txtDefaultValue.SearchCondition("%REFERENCE_TABLE_ID%")
                                    _typConnection.prmParameters.GetNonParamDetails(lReferenceTableID, txtDefaultValue)
                                Else
                                    If txtDefaultValue.ID <> 0 Then
                                        txtDefaultValue.Text = txtDefaultValue.ID
                                    End If
                                End If

                                'Task 0001302 - MANDATORY - if mandatory ensure there is a value
                                If txtDefaultValue.ID > 0 And txtDefaultValue.Text = "" Then
                                    txtDefaultValue.BackColor = Drawing.Color.Salmon
                                    AddHandler txtDefaultValue.ID_Changed, AddressOf txtTextbox_ID_Changed
                                End If
                            End If

                            ctlControl = clsCommonFunctions.GetControlByName("chkHide_" & .Rows(i)("FieldName").ToString, pnlControls, _typConnection)
                            If Not IsNothing(ctlControl) Then
                                ' A box is checked only when the stored value is numerically 1.
                                ' Empty or null values leave it unchecked.
                                CType(ctlControl, CheckBox).Checked = (Val(.Rows(i)("Hide").ToString) = 1)
                            End If

                            ctlControl = clsCommonFunctions.GetControlByName("chkMandatory_" & .Rows(i)("FieldName").ToString, pnlControls, _typConnection)
                            If Not IsNothing(ctlControl) Then
                                CType(ctlControl, CheckBox).Checked = (Val(.Rows(i)("Mandatory").ToString) = 1)
                            End If

                            If IsDBNull(.Rows(i)("LastUpdated")) = False Then
                                dtLastUpdated = .Rows(i)("LastUpdated")
                            End If

                        Next
                        ' The label's Tag supplies the format passed to FormatDate.
                        lblLastUpdatedDate.Text = _typConnection.mlpProcessor.FormatDate(dtLastUpdated, lblLastUpdatedDate.Tag)
                    End With
            End Select
      
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try

            ' The whole form is handed to the save routine. On success the form reloads so that
            ' glCurrentValues and the highlighting match the stored data, and on failure nothing
            ' reloads.
            If clsClientPreferences.SaveClientPreferences(Me, _typConnection) Then
                _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
                LoadDataToForm()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Try
            Close()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    'Support Issue - Task 0001658
    Private Sub btnBrowse_Click(sender As Object, e As EventArgs)
        Try
            ' Mid is 1-based, so starting at 8 drops the 7-character "BROWSE_" prefix. For
            ' example, "BROWSE_ABC" gives "ABC".
            Dim sFieldName As String = Microsoft.VisualBasic.Mid(CType(sender, Button).Tag, 8) 'drop the first 7 characters ("BROWSE_")
            Dim ctlControl As Control = clsCommonFunctions.GetControlByName("txtDefault_" & sFieldName, pnlControls, _typConnection)
            If Not IsNothing(ctlControl) Then
                Dim txtDefaultValue As AdvancedTextBox.AdvancedTextBox = ctlControl
                ' Opens the lookup on the textbox in the same row as the clicked button.
                txtDefaultValue.LookupCode(True)
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub pnlControls_MouseEnter(sender As Object, e As EventArgs) Handles pnlControls.MouseEnter
        Try
            ' Selecting the panel whenever the pointer enters it moves focus away from any
            ' generated textbox.
            pnlControls.Select()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub lblDisplay_MouseDown(sender As Object, e As MouseEventArgs)
        Try

            ' The label's PARAM ID is copied to the menu item, because the click handler receives
            ' the menu item as its sender and not the label. Any mouse button opens the menu at
            ' the cursor.
            mnuShowDetails.Tag = sender.tag
            cmsClientPrefOptions.Show(Control.MousePosition)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub mnuShowDetails_Click(sender As Object, e As EventArgs) Handles mnuShowDetails.Click
        Try
            Dim strMessage As String = ""
            ' sender.tag is late bound, so this line depends on Option Strict being off. The tag
            ' is the PARAM ID copied in lblDisplay_MouseDown.
            Dim typClientPref As cls_Param = _typConnection.prmParameters.GetParamClass("CLIENT_PREFERENCES_FIELDS", sender.tag)

            ' Task 0000770 - Client Preferences - code and type switched around.

            strMessage = _typConnection.chlHandler.GetMLMessage("frmClientPreferences_1", New String() {"CLIENT_PREFERENCES_FIELDS", typClientPref.Code, typClientPref.DateField1, _
                        typClientPref.DateField2, typClientPref.Description, typClientPref.FlagField1, typClientPref.FlagField2, typClientPref.FlagField3, typClientPref.FlagField4, _
                        typClientPref.FlagField5, typClientPref.ID, typClientPref.IsModified, typClientPref.LastUpdated, typClientPref.NumField1, typClientPref.NumField2, _
                        typClientPref.NumField3, typClientPref.NumField4, typClientPref.NumField5, typClientPref.NumField6, typClientPref.NumField7, typClientPref.NumField8, _
                        typClientPref.NumField9, typClientPref.NumField10, typClientPref.RowBackColour, typClientPref.TextField1, typClientPref.TextField2, typClientPref.TextField3, _
                        typClientPref.TextField4, typClientPref.TextField5, typClientPref.NumField11, typClientPref.NumField12, typClientPref.NumField13})

            typClientPref = Nothing

            ' The Using block disposes the popup once the modal dialog has closed.
            Using frm As New frmClientPreferencesDetailsPopup
                frm.txtMessage.Text = strMessage
                frm.ShowDialog()
            End Using

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtTextbox_ID_Changed(sender As Object, e As EventArgs)
        Try
            ' The colour is reset only when the ID change leaves visible text. An ID that still
            ' resolves to nothing keeps the salmon highlight.
            If CType(sender, AdvancedTextBox.AdvancedTextBox).Text <> "" Then
                CType(sender, AdvancedTextBox.AdvancedTextBox).BackColor = Drawing.SystemColors.Window
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
