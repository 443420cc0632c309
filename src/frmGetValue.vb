''' <summary>
''' Prompts for one value in a small form. The caller configures it through write-only properties
''' before showing it, then reads the outcome from CancelPressed and StandardValue. Save runs
''' ValidateForm and then SaveValue, and closes the form only when validation passes. Any other
''' close, whether by Cancel or the window's close button, leaves CancelPressed true. The numeric,
''' zero, negative and blank flags steer validation, and ConnectionObject must be set first because
''' every warning and error report goes through its handler.
''' </summary>
Public Class frmGetValue
    ''' <summary>
    ''' Stays blank unless a save succeeds while the text box is visible, so a cancelled prompt
    ''' returns an empty StandardValue.
    ''' </summary>
    Private _sStandardValue As String = ""
    Private _bStandardNumeric As Boolean
    ''' <summary>
    ''' Zero and negative numbers pass by default. Blank text is refused by default, but only in
    ''' text mode, since numeric mode relies on IsNumeric instead.
    ''' </summary>
    Private _bZeroAllowed As Boolean = True
    Private _bNegativeAllowed As Boolean = True
    Private _bBlankAllowed As Boolean
    Private _bCancelPressed As Boolean
    ''' <summary>
    ''' Tells the Closed handler whether the close came from a successful save.
    ''' </summary>
    Private _bSavePressed As Boolean

    Private _typConnection As clsConnectionVars


#Region "Properties"
    Public Property ConnectionObject() As clsConnectionVars
        Get
            Return (_typConnection)
        End Get
        Set(ByVal Value As clsConnectionVars)
            _typConnection = Value
        End Set
    End Property

    Public WriteOnly Property Heading() As String
        Set(ByVal Value As String)
            ' allows user to set a heading for the form
            Me.Text = Value
        End Set
    End Property

    Public WriteOnly Property Message() As String
        Set(ByVal Value As String)
            lblMessage.Text = Value
            lblMessage.Visible = True
            ' Puts the entry row three pixels below the message, so setting Message after
            ' StandardLabel still pushes the row down.
            lblStandard.Top = lblMessage.Bottom + 3
            txtStandard.Top = lblStandard.Top
        End Set
    End Property

    Public WriteOnly Property StandardLabel() As String
        Set(ByVal Value As String)
            lblStandard.Text = Value
            lblStandard.Visible = True
            ' Showing the text box is what switches on validation and value capture, because
            ' ValidateForm and SaveValue skip everything while it is hidden.
            txtStandard.Visible = True
            ' With no message shown (Message puts the row below it), the row moves up into the
            ' message's place.
            If lblStandard.Top < lblMessage.Bottom Then
                lblStandard.Top = lblMessage.Top
                txtStandard.Top = lblStandard.Top
            End If
        End Set
    End Property

    Public WriteOnly Property StandardNumeric() As Boolean
        Set(ByVal Value As Boolean)
            _bStandardNumeric = Value
            ' Only right alignment is ever applied. Setting False later records the flag but
            ' leaves the alignment unchanged.
            If _bStandardNumeric = True Then
                txtStandard.TextAlign = HorizontalAlignment.Right
            End If
        End Set
    End Property

    Public WriteOnly Property ZeroAllowed() As Boolean
        Set(ByVal Value As Boolean)
            _bZeroAllowed = Value
        End Set
    End Property

    Public WriteOnly Property NegativeAllowed() As Boolean
        Set(ByVal Value As Boolean)
            _bNegativeAllowed = Value
        End Set
    End Property

    Public WriteOnly Property BlankAllowed() As Boolean
        Set(ByVal Value As Boolean)
            _bBlankAllowed = Value
        End Set
    End Property

    Public ReadOnly Property CancelPressed() As Boolean
        Get
            Return (_bCancelPressed)
        End Get
    End Property

    Public ReadOnly Property StandardValue() As String
        Get
            Return (_sStandardValue)
        End Get
    End Property
#End Region

    Private Sub frmGetValue_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            InitialiseTextboxes()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub InitialiseTextboxes()
        Try
            ' The advanced text box takes the connection's handler, so ConnectionObject must be
            ' set before the form loads.
            txtAdvanced.CentralHandler = _typConnection.chlHandler
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmGetValue_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Try
            ' if user has pressed save button, form closure is automatic
            ' if not, either cancel button has been used or user has used window close button
            ' if the close button is used, save should be canceled
            If _bSavePressed = False Then
                _bCancelPressed = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            ' Cancel sets the flag itself; Closed would set it anyway, because _bSavePressed stays
            ' False.
            _bCancelPressed = True
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            ' A failed validation keeps the form open so the user can correct the entry.
            If SaveValue() = True Then
                ' The flag must be set before Close, because Close raises Closed, which would
                ' otherwise mark the prompt as cancelled.
                _bSavePressed = True
                Me.Close()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Function SaveValue() As Boolean
        Dim bSuccess As Boolean = False

        Try
            If ValidateForm() = True Then
                ' gather information
                If txtStandard.Visible = True Then
                    If _bStandardNumeric = True Then
                        ' Numeric text is stored as Val's result converted back to text, so "
                        ' 12.50" is saved as "12.5".
                        _sStandardValue = Val(txtStandard.Text).ToString
                    Else
                        _sStandardValue = txtStandard.Text
                    End If
                End If


                'save form
                ' if the form is closed successfully then the function should return true
                bSuccess = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    Private Function ValidateForm() As Boolean
        Dim dblValue As Double
        Dim bSuccess As Boolean = False

        Try
            ' With the text box hidden nothing is checked and the result stays False, so Save
            ' never closes the form in that state.
            If txtStandard.Visible = True Then
                bSuccess = True
                If _bStandardNumeric = True Then
                    ' check if textbox is numeric
                    If IsNumeric(txtStandard.Text) = False Then
                        _typConnection.chlHandler.MLMsg_Handler("stdNotNumeric", MsgBoxStyle.Exclamation, lblStandard.Text)
                        txtStandard.Focus()
                        Return (False)
                    End If

                    ' Val supplies the number tested below. For example, with ZeroAllowed False,
                    ' "0.00" passes IsNumeric but is then refused as zero.
                    dblValue = Val(txtStandard.Text)

                    ' check of the value entered is zero or negative
                    If (_bZeroAllowed = False And dblValue = 0) Or (_bNegativeAllowed = False And dblValue < 0) Then
                        _typConnection.chlHandler.MLMsg_Handler("stdInvalidValue", MsgBoxStyle.Exclamation, lblStandard.Text)
                        txtStandard.Focus()
                        Return (False)
                    End If
                Else
                    ' Blank means empty after trimming, so "   " is refused when BlankAllowed is
                    ' False. A value that passes is saved untrimmed.
                    If _bBlankAllowed = False And txtStandard.Text.Trim = "" Then
                        _typConnection.chlHandler.MLMsg_Handler("stdInvalidValue", MsgBoxStyle.Exclamation, lblStandard.Text)
                        txtStandard.Focus()
                        Return (False)
                    End If
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception is reported and treated as a failed validation, which keeps the form
            ' open.
            bSuccess = False
        End Try

        Return bSuccess
    End Function

End Class
