' Lists client preferences in a shared listing grid and lets the user open one for editing. The
' connection is saved before the designer setup runs. Setting Mode renames and retitles the form,
' and in normal mode adds an Edit menu. That menu opens the client preferences edit form for the
' selected row's ID and description. On load, the base listing gets the connection's central
' handler and a print object. A label then shows the database server, the SQL isolation level and
' the database name.
Imports CentralHandlerLibrary
Imports AdvancedSearch

Partial Public Class frmClientPreferencesListing

    ''' <summary>
    ''' Shared by every handler for database access and error reporting.
    ''' </summary>
    Private _typConnection As clsConnectionVars

    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New()
        _typConnection = typConnection
        InitializeComponent()
    End Sub

    Public Overrides Property Mode() As ICS_Enums.enumFormOpeningMode
        Get
            Return MyBase.Mode
        End Get
        Set(value As ICS_Enums.enumFormOpeningMode)
            MyBase.Mode = value
            ' Select mode sets no menus, so Edit is offered only in normal mode.
            If value = ICS_Enums.enumFormOpeningMode.SelectMode Then
                Me.Name = "frmClientPreferencesListbox"
                Me.Text = "Client Preferences"
            End If
            If value = ICS_Enums.enumFormOpeningMode.NormalMode Then
                Me.Name = "frmClientPreferencesListing"
                Me.Text = "Client Preferences - Listing"
                InitialiseMenus()
            End If
        End Set
    End Property

    Private Sub InitialiseMenus()
        Try
            dgListing.AddNewMenu("Edit", "mnuClientPreferences_Edit", "mnuClientPreferences_Edit", True, AddressOf mnuEdit_Click)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub mnuEdit_Click(sender As Object, e As EventArgs)
        Try
            ' Column 0 holds the group ID. An empty value means no usable row is selected, so
            ' nothing opens.
            If dgListing.Item(dgListing.CurrentRowIndex, 0).ToString <> "" Then
                ' The edit form is fetched through the application's menu lookup by its menu key
                ' and cast to frmClientPreferences. Its ID and name are set before Show.
                With CType(_typConnection.chlHandler.ApplicationObject.GetMenuForm("mnuClientPreferences_Edit", False), frmClientPreferences)
                    .GroupNameID = dgListing.Item(dgListing.CurrentRowIndex, 0)
                    .GroupName = dgListing.Item(dgListing.CurrentRowIndex, dgListing.ColIndex("Description"))
                    .Show()
                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmPrintingFormatListing_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim s As String
        Try
            s = String.Empty
            Initialise()

            s = "DB Server "
            ' The server name is the first cell of the first row of the SERVERPROPERTY query.
            s = s & _typConnection.dbcConnector.GetDataView("SELECT SERVERPROPERTY('servername') ")(0)(0).ToString
            s = s & ", using "
            ' Isolation values not listed here add no text after "using ".
            Select Case _typConnection.dbcConnector.SQLIsolation

                Case DBConnector.EnumSQLIsolation.SQLIsolation_Undefined
                    s = s + "SQL Isolation level Undefined"
                Case DBConnector.EnumSQLIsolation.SQLIsolation_Committed
                    s = s + "SQL Isolation level READ COMMITTED"
                Case DBConnector.EnumSQLIsolation.SQLIsolation_Snapshot
                    s = s + "SQL Isolation level SNAPSHOT"
            End Select
            s = s & " in database "
            s = s & _typConnection.dbcConnector.DatabaseName

            lblSQLIsolationInUse.Text = s

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overrides Sub Initialise()
        Try
            Dim print As clsPrintObject = New clsPrintObject
            ' Handler and print object are assigned before MyBase.Initialise, so they are in place
            ' when the base setup runs.
            Me.CentralHandler = _typConnection.chlHandler
            Me.PrintObject = print
            MyBase.Initialise()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
