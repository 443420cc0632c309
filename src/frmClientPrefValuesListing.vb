' Listing form for client preference values that also acts as its own query generator. On load it
' runs a stored procedure and then Initialise. Initialise wires in the connection's handler, a
' print object and the form itself as query object before the base setup, and Generate_Where
' supplies the optional filter.
Imports ICSGrid
Imports DBConnector
Imports ICS_Enums
Public Class frmClientPrefValuesListing
    Implements iQueryGeneration
    Private _typConnection As clsConnectionVars

    Public Sub New(typConnection As clsConnectionVars)
        _typConnection = typConnection
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Besides passing the mode to the base form, renames the form and changes its caption for
    ''' Listbox and Main modes; any other mode keeps the current name and text.
    ''' </summary>
    Public Overrides Property Mode() As enumFormOpeningMode
        Get
            Return MyBase.Mode
        End Get
        Set(ByVal Value As enumFormOpeningMode)
            MyBase.Mode = Value
            If Value = enumFormOpeningMode.Listbox Then
                MyBase.Name = "frmClientPrefValuesListbox"
                Me.Text = "Client Pref Values"
            End If
            If Value = enumFormOpeningMode.Main Then
                MyBase.Name = "frmClientPrefValuesListing"
                Me.Text = "Client Pref Values - Listing"
            End If
        End Set
    End Property

    Private Sub frmClientPrefValuesListing_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ' Runs before Initialise so the descriptions are filled in before the listing is set
            ' up.
            _typConnection.dbcConnector.ExecSQL("EXEC dbo.PopulateClientPrefDefaultDesc ")
            Call Initialise()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overrides Sub Initialise()
        Try

            Dim typPrintObject As New clsPrintObject
            Me.CentralHandler = _typConnection.chlHandler
            Me.PrintObject = typPrintObject
            ' The form itself supplies Generate_Where through iQueryGeneration.
            Me.QueryObject = Me
            MyBase.Initialise()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when the box is unchecked; when it is checked, the filter keeps rows
    ''' with a positive DefaultID but a null or empty DefaultCode. The leading AND check lets
    ''' further conditions be appended.
    ''' </summary>
    Public Function Generate_Where() As String Implements iQueryGeneration.Generate_Where
        Try
            Dim sWhere As String = ""

            If Me.chkInvalidOnly.Checked Then
                If sWhere <> "" Then sWhere = sWhere & " AND "
                sWhere = sWhere & " DefaultID > 0 AND ISNULL(DefaultCode, '') = '' "
            End If

            Generate_Where = sWhere
        Catch ex As System.Exception
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


End Class
