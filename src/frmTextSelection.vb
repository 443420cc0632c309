' Text-entry dialog that follows the same pattern as the date dialog: the caller sets the caption
' and the label, shows the form, then reads Successful and EnteredText. Save runs a standard
' length check on the text box. Passing text is stored and the form closes; failing text keeps the
' form open. Exit closes with Successful False and EnteredText Nothing.
Imports ICS.Security
Imports CentralHandlerLibrary

Public Class frmTextSelection

#Region "Private member variables..."
    Private _typConnection As clsConnectionVars
    Private _sEntered As String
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
            Return lblText.Text
        End Get
        Set(ByVal Value As String)
            lblText.Text = Value
        End Set
    End Property
    ''' <summary>
    ''' Remains Nothing until a successful Save.
    ''' </summary>
    Public ReadOnly Property EnteredText() As String
        Get
            Return _sEntered
        End Get
    End Property
    ''' <summary>
    ''' True only after ValidateText has accepted the entry.
    ''' </summary>
    Public ReadOnly Property Successful() As Boolean
        Get
            Return _bSuccessful
        End Get
    End Property
#End Region

#Region "Form events..."
    Private Sub frmNumberSelection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'No coding required

    End Sub
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub
    ''' <summary>
    ''' This handler is wired to btnSave, even though its name says Select.
    ''' </summary>
    Private Sub btnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            If ValidateText() Then
                Me.Close()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub
#End Region

#Region "Validation..."
    Private Function ValidateText() As Boolean
        Try
            ' The label's current text is passed along with the Length check; a failed check
            ' returns False and leaves the form open.
            If clsCommonFunctions.ValidateStdText(txtText, lblText.Text, ICS_Enums.eValStdText.Length, _typConnection) = False Then
                Return False
            End If

            ' The text is stored exactly as typed, without trimming.
            _sEntered = txtText.Text
            _bSuccessful = True

            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception is treated as invalid entry, so the form does not close.
            Return False

        End Try
    End Function
#End Region

End Class
