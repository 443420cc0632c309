''' <summary>
''' Shows a modal question with one button per caption plus an optional Cancel, and records which
''' button closed it. The caller must set ConnectionObject first, because every method reports
''' errors through it; then LoadMessage, which fixes the row where buttons go; then LoadButtons,
''' which lays the buttons out left to right and tallies their total width and lowest edge; and
''' optionally RepositionButtons to shift them sideways. A shared click handler stores the clicked
''' button's Tag in the response and closes the form, so after ShowDialog returns, ButtonResponse
''' holds 1 to n for a caption button or -1 for Cancel.
''' </summary>
Public Class frmQuestionBox

    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Starts at -1, so closing the form without a button, for example from the title bar, reads
    ''' the same as Cancel.
    ''' </summary>
    Private _iButtonResponse As Integer = -1    'Reflects the button clicked

    Private btnResponse As Button
    Private _iButtonTop As Integer
    Private _iButtonLeft As Integer
    Private _iTotalButtonWidth As Integer
    Private _iButtonBottom As Integer
    ''' <summary>
    ''' Used by the caller to decide whether the message label fits or the form has to widen.
    ''' </summary>
    Private _iMinFormWidth As Integer = 300
    Private _iMaxFormWidth As Integer = 600

    Public Property ConnectionObject() As clsConnectionVars
        'Property to hold the connection object for the current session and database.
        '============================================================================
        Get
            Return _typConnection
        End Get

        Set(value As clsConnectionVars)
            _typConnection = value
        End Set
    End Property

    Public Property MinFormWidth() As Integer
        '============================================================================
        Get
            Return _iMinFormWidth
        End Get

        Set(value As Integer)
            _iMinFormWidth = value
        End Set
    End Property

    Public Property MaxFormWidth() As Integer
        '============================================================================
        Get
            Return _iMaxFormWidth
        End Get

        Set(value As Integer)
            _iMaxFormWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Sum of button widths plus the 4-pixel gaps between them, with the trailing gap removed.
    ''' </summary>
    Public Property TotalButtonWidth() As Integer
        '============================================================================
        Get
            Return _iTotalButtonWidth
        End Get

        Set(value As Integer)
            _iTotalButtonWidth = value
        End Set
    End Property

    Public Property ButtonBottom() As Integer
        '============================================================================
        Get
            Return _iButtonBottom
        End Get

        Set(value As Integer)
            _iButtonBottom = value
        End Set
    End Property

    Public ReadOnly Property ButtonResponse() As Integer
        'Returns the response value of the form button clicked to close it
        '=================================================================
        Get
            Return _iButtonResponse
        End Get
    End Property

    Private Sub frmQuestionBox_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

    Public Sub LoadMessage(sMessage As String)
        'Attempts to load a multi-language message into the lblMessage label
        '===================================================================
        Try
            With lblMessage
                .Text = _typConnection.chlHandler.GetMLMessage(sMessage)
                If .Text = "" Then .Text = sMessage
                ' Buttons are placed 30 pixels below the message, so this must run before
                ' LoadButtons.
                _iButtonTop = .Bottom + 30
            End With
        Catch Excep As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Sub LoadButtons(bShowCancel As Boolean, iStartLeft As Integer, sButtonText() As String)
        'Loads the buttons on the form with the appropriate entries
        '==========================================================
        Try
            _iButtonLeft = iStartLeft
            ' _iTotalButtonWidth isn't reset here, so a second call adds to the earlier total.
            _iButtonBottom = 0

            For iButtonNo As Integer = 0 To sButtonText.Length - 1
                btnResponse = New Button
                Me.Controls.Add(btnResponse)
                With btnResponse
                    ' The 1-based name is how RepositionButtons finds each button again, so both
                    ' must use the same pattern.
                    .Name = "btnResponse_" & iButtonNo + 1
                    .Left = _iButtonLeft
                    .Top = _iButtonTop
                    .AutoSize = True
                    .Text = sButtonText(iButtonNo)
                    ' Auto-sized widths are clamped to 72–160 pixels with a fixed height of 24;
                    ' for example a caption that auto-sizes to 50 pixels becomes 72 wide.
                    If .Width > 160 Then
                        .AutoSize = False
                        .Width = 160
                        .Height = 24
                    ElseIf .Width < 72 Then
                        .AutoSize = False
                        .Width = 72
                        .Height = 24
                    End If
                    ' This 1-based Tag is the value the click handler returns as the response.
                    .Tag = iButtonNo + 1
                    _iButtonLeft = .Right + 4
                    _iTotalButtonWidth += .Width + 4
                    If .Bottom > _iButtonBottom Then _iButtonBottom = .Bottom
                End With
                AddHandler btnResponse.Click, AddressOf btnResponse_Click
            Next

            If bShowCancel Then
                With btnCancel
                    .Visible = True
                    .Left = _iButtonLeft
                    .Top = _iButtonTop
                    ' Tag -1 makes Cancel return the same value as closing the form without a
                    ' button.
                    .Tag = -1
                    _iButtonLeft = .Right + 4
                    _iTotalButtonWidth += .Width + 4
                    If .Bottom > _iButtonBottom Then _iButtonBottom = .Bottom
                End With
                AddHandler btnCancel.Click, AddressOf btnResponse_Click
            End If

            ' Removes the gap counted after the last button; for example widths 72 and 90 give
            ' (72+4)+(90+4)-4 = 166.
            _iTotalButtonWidth -= 4
        Catch Excep As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only Left is changed, so buttons keep the row set by LoadButtons; a name that isn't found,
    ''' and so gives Nothing, is skipped, which lets the count exceed the real number of buttons.
    ''' </summary>
    Public Sub RepositionButtons(bShowCancel As Boolean, iStartLeft As Integer, iButtonCount As Integer)
        'Resets the positions of the buttons on the form
        '===============================================
        Try
            _iButtonLeft = iStartLeft
            Dim btnControl As Button

            For iButtonNo As Integer = 1 To iButtonCount
                btnControl = clsCommonFunctions.GetControlByName("btnResponse_" & iButtonNo, Me, _typConnection)
                If Not IsNothing(btnControl) Then
                    With btnControl
                        .Left = _iButtonLeft
                        _iButtonLeft = .Right + 4
                    End With
                End If
            Next

            If bShowCancel Then
                With btnCancel
                    .Left = _iButtonLeft
                    _iButtonLeft = .Right + 4
                End With
            End If
        Catch Excep As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub btnResponse_Click(sender As Object, e As EventArgs)
        'Click-event for all buttons to record the button click value before closing
        '==========================================================================
        Try
            ' Val turns the Tag into the response, giving 1 to n for caption buttons and -1 for
            ' Cancel.
            _iButtonResponse = Val(CType(sender, Button).Tag)
            ' Closing ends ShowDialog in the caller, which then reads ButtonResponse.
            Me.Close()
        Catch Excep As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
