Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Windows.Forms

''' <summary>
''' Dialog that asks for one number. The caller sets the limits and rules, shows the form, then
''' reads Successful and EnteredNumber after it closes.
''' </summary>
Public Class frmNumberSelection

    ''' <summary>
    ''' The connection is stored before InitializeComponent because the click handlers report errors
    ''' through its chlHandler.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        _typConnection = typConnection
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " Properties "
    '*******************************************************************************
    'Title:             HeaderText
    'Arguments:         String
    'Description:       Sets caption for form.
    'Returns:           String 
    '*******************************************************************************
    Public Property HeaderText() As String
        Get
            HeaderText = Text
        End Get
        Set(ByVal Value As String)
            Text = Value
        End Set
    End Property

    '*******************************************************************************
    'Title:             SelectionText
    'Arguments:         String
    'Description:       Sets label caption which defines value requested.
    'Returns:           String
    '*******************************************************************************
    Public Property SelectionText() As String
        Get
            SelectionText = lblNumber.Text
        End Get
        Set(ByVal Value As String)
            lblNumber.Text = Value
        End Set
    End Property

    '*******************************************************************************
    'Title:             FormWidth
    'Arguments:         Integer
    'Description:       Sets width of form.  WO if below 250.
    'Returns:           Void
    '*******************************************************************************
    Public WriteOnly Property FormWidth() As Integer
        Set(ByVal Value As Integer)
            ' Widths below 250 are raised to 250. For example, 200 becomes 250, while 300 is kept.
            If Value < 250 Then Value = 250
            Width = Value
        End Set
    End Property

    '*******************************************************************************
    'Title:             FormHeight
    'Arguments:         Integer
    'Description:       Sets height of form.  WO if below 180.
    'Returns:           Void
    '*******************************************************************************
    Public WriteOnly Property FormHeight() As Integer
        Set(ByVal Value As Integer)
            ' Heights below 180 are raised to 180. For example, 120 becomes 180.
            If Value < 180 Then Value = 180
            Height = Value
        End Set
    End Property

    '*******************************************************************************
    'Title:             DefaultNumber
    'Arguments:         Double
    'Description:       Places default value in textbox.
    'Returns:           Void
    '*******************************************************************************
    Public WriteOnly Property DefaultNumber() As Double
        Set(ByVal Value As Double)
            ' This only fills the textbox. The value is not checked until Save is pressed, and
            ' EnteredNumber stays 0 until then.
            txtNumber.Text = Value.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Set
    End Property

    '*******************************************************************************
    'Title:             MinimumNumber
    'Arguments:         Double 
    'Description:       Sets lowest number that can be entered.
    'Returns:           Double
    '*******************************************************************************
    Public Property MinimumNumber() As Double
        Get
            MinimumNumber = _dMinimum
        End Get
        Set(ByVal Value As Double)
            _dMinimum = Value
            ' Setting a minimum switches its check on, and nothing here switches it off again.
            ' While the flag is False there is no lower bound.
            _bMinimumSet = True
        End Set
    End Property

    '*******************************************************************************
    'Title:             MaximumNumber
    'Arguments:         Double
    'Description:       Sets highest number that can be entered.
    'Returns:           Double 
    '*******************************************************************************
    Public Property MaximumNumber() As Double
        Get
            MaximumNumber = _dMaximum
        End Get
        Set(ByVal Value As Double)
            _dMaximum = Value
            ' Setting a maximum switches its check on, and it stays on. While the flag is False
            ' there is no upper bound.
            _bMaximumSet = True
        End Set
    End Property

    '*******************************************************************************
    'Title:             ZeroAllowed
    'Arguments:         Boolean
    'Description:       Sets whether zero can be entered
    'Returns:           Boolean
    '*******************************************************************************
    Public Property ZeroAllowed() As Boolean
        Get
            ZeroAllowed = _bZeroAllowed
        End Get
        Set(ByVal Value As Boolean)
            _bZeroAllowed = Value
        End Set
    End Property

    '*******************************************************************************
    'Title:             NegativeAllowed
    'Arguments:         Boolean
    'Description:       Sets whether negative numbers can be entered
    'Returns:           Boolean
    '*******************************************************************************
    Public Property NegativeAllowed() As Boolean
        Get
            NegativeAllowed = _bNegativeAllowed
        End Get
        Set(ByVal Value As Boolean)
            _bNegativeAllowed = Value
        End Set
    End Property

    '*******************************************************************************
    'Title:             EnteredNumber
    'Description:       Returns number entered.
    'Returns:           Double 
    '*******************************************************************************
    Public ReadOnly Property EnteredNumber() As Double
        Get
            EnteredNumber = _dEntered
        End Get
    End Property

    '*******************************************************************************
    'Title:             Successful
    'Description:       Returns whether user did not cancel
    'Returns:           Boolean 
    '*******************************************************************************
    Public ReadOnly Property Successful() As Boolean
        Get
            Successful = _bSuccessful
        End Get
    End Property

#End Region

#Region " Class variables "
    Private _typConnection As clsConnectionVars
    Private _dMinimum As Double
    Private _dMaximum As Double
    ''' <summary>
    ''' Stays 0 unless a number passes ValidateNumber.
    ''' </summary>
    Private _dEntered As Double
    Private _bMinimumSet As Boolean = False
    Private _bMaximumSet As Boolean = False
    ''' <summary>
    ''' With both rule flags False by default, a new dialog accepts only positive numbers.
    ''' </summary>
    Private _bZeroAllowed As Boolean = False
    Private _bNegativeAllowed As Boolean = False
    ''' <summary>
    ''' Stays False when the user exits or closes the form, so callers must check it before trusting
    ''' EnteredNumber.
    ''' </summary>
    Private _bSuccessful As Boolean = False
#End Region

#Region " Form Methods "

    '*******************************************************************************
    'Title:             Form_Load
    'Arguments:         sender:Object,e:EventArgs
    '*******************************************************************************
    Private Sub frmNumberSelection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    '*******************************************************************************
    'Title:             btnExit_Click
    'Arguments:         sender:Object, e:System_EventArgs
    'Description:       Closes form.  
    'Returns:           Void
    '*******************************************************************************
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            ' Closing here leaves Successful False and EnteredNumber unchanged.
            Close()

        Catch Exc As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Sub

    '*******************************************************************************
    'Title:             btnSelect_Click
    'Arguments:         sender:Object, e:System_EventArgs
    'Description:       Obtains selection and closes form.  
    'Returns:           Void
    '*******************************************************************************
    Private Sub btnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            ' The form stays open after an invalid entry so the user can correct it.
            If ValidateNumber() Then Close()

        Catch Exc As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Sub

    '*******************************************************************************
    'Title:             ValidateNumber
    'Description:       Ensures number entered is within parameters.
    '*******************************************************************************
    Private Function ValidateNumber() As Boolean
        ' Val reads leading numeric characters and uses a period as the decimal separator. For
        ' example, "12abc" gives 12 and "abc" gives 0, so text with no number is then judged by
        ' the zero rule.
        Dim dNumberEntered As Double
        Try
            'Get number entered 
            dNumberEntered = Val(txtNumber.Text)
            ' Every rule must pass, and the first failure shows the same message. A minimum of -5
            ' still rejects -3 unless NegativeAllowed is True.
            If _bMinimumSet AndAlso dNumberEntered < _dMinimum Then
                _typConnection.chlHandler.MLMsg_Handler("stdNumberInvalid", MsgBoxStyle.Exclamation)
                ValidateNumber = False
                Exit Function
            End If
            If _bMaximumSet AndAlso dNumberEntered > _dMaximum Then
                _typConnection.chlHandler.MLMsg_Handler("stdNumberInvalid", MsgBoxStyle.Exclamation)
                ValidateNumber = False
                Exit Function
            End If
            If Not _bZeroAllowed AndAlso dNumberEntered = 0 Then
                _typConnection.chlHandler.MLMsg_Handler("stdNumberInvalid", MsgBoxStyle.Exclamation)
                ValidateNumber = False
                Exit Function
            End If
            If Not _bNegativeAllowed AndAlso dNumberEntered < 0 Then
                _typConnection.chlHandler.MLMsg_Handler("stdNumberInvalid", MsgBoxStyle.Exclamation)
                ValidateNumber = False
                Exit Function
            End If
            ' The number is stored only after all checks pass.
            _dEntered = dNumberEntered
            _bSuccessful = True
            ValidateNumber = True

        Catch Exc As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
            ' Any exception counts as invalid, so the form stays open.
            ValidateNumber = False
        End Try
    End Function

#End Region

End Class
