' Date-picking dialog: the caller sets the caption, the label text and optional minimum and
' maximum dates, shows the form, then reads Successful and SelectedDate. Select checks the
' picker's date against whichever bounds were set. A valid date is stored and the form closes; a
' date out of range shows stdDateInvalid and the form stays open. Exit closes without setting
' Successful, so SelectedDate keeps its default value.
Imports ICS.Security
Imports CentralHandlerLibrary

Public Class frmDateSelection

#Region "Private member variables..."
    Private _typConnection As clsConnectionVars
    Private _dteMinimum As DateTime
    Private _dteMaximum As DateTime
    Private _dteSelected As DateTime
    ''' <summary>
    ''' These flags tell an unset bound apart from a DateTime default, so a bound is checked only
    ''' after its setter has run.
    ''' </summary>
    Private _bMinimumSet As Boolean = False
    Private _bMaximumSet As Boolean = False
    ''' <summary>
    ''' Becomes True only when ValidateDate passes.
    ''' </summary>
    Private _bSuccessful As Boolean = False
#End Region

#Region "Constructors..."
    Public Sub New(ByVal typConnection As clsConnectionVars)
        _typConnection = typConnection
        InitializeComponent()
    End Sub
#End Region

#Region "Public properties..."
    Public Property HeaderText() As String
        Get
            Return Me.Text
        End Get
        Set(ByVal Value As String)
            Me.Text = Value
        End Set
    End Property
    Public Property SelectionText() As String
        Get
            Return lblDate.Text
        End Get
        Set(ByVal Value As String)
            lblDate.Text = Value
        End Set
    End Property
    Public Property MinimumDate() As DateTime
        Get
            Return _dteMinimum
        End Get
        Set(ByVal Value As DateTime)
            ' The time is stripped, so bounds compare whole days; a minimum given with an
            ' afternoon time still admits that entire day.
            _dteMinimum = Value.Date
            _bMinimumSet = True
        End Set
    End Property
    Public Property MaximumDate() As DateTime
        Get
            Return _dteMaximum
        End Get
        Set(ByVal Value As DateTime)
            ' As with the minimum, only the date part is kept.
            _dteMaximum = Value.Date
            _bMaximumSet = True
        End Set
    End Property
    ''' <summary>
    ''' Holds the DateTime default until a successful Select, so callers should check Successful
    ''' first.
    ''' </summary>
    Public ReadOnly Property SelectedDate() As DateTime
        Get
            Return _dteSelected
        End Get
    End Property
    Public ReadOnly Property Successful() As Boolean
        Get
            Return _bSuccessful
        End Get
    End Property
#End Region

#Region "Form events..."
    Private Sub frmDateSelection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'No coding required

    End Sub
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub
    Private Sub btnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect.Click
        Try
            ' The form closes only on a valid date; a rejected date leaves it open for another
            ' choice.
            If ValidateDate() Then
                Me.Close()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub
#End Region

#Region "Validation..."
    Private Function ValidateDate() As Boolean
        Try
#Region "Variables..."
            Dim dteSelected As DateTime
#End Region

            ' The picker's time of day is dropped, to match the date-only bounds.
            dteSelected = dtpSelectDate.Value.Date

            If _bMinimumSet Then
                ' Bounds are inclusive: a date equal to the minimum or the maximum is accepted.
                If dteSelected < _dteMinimum Then
                    _typConnection.chlHandler.MLMsg_Handler("stdDateInvalid", vbExclamation)
                    Return False
                End If
            End If

            If _bMaximumSet Then
                If dteSelected > _dteMaximum Then
                    _typConnection.chlHandler.MLMsg_Handler("stdDateInvalid", vbExclamation)
                    Return False
                End If
            End If

            ' The result is stored only after both checks pass.
            _dteSelected = dteSelected
            _bSuccessful = True

            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception counts as a failed selection, so the form stays open.
            Return False

        End Try

    End Function
#End Region

End Class
