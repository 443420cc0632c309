''' <summary>
''' The signed-in user's security session: who the user is, whether they are a super user and which
''' functions ([Function] rows, reached through their user groups) they may run. The application
''' makes one after its sign-in and keeps it in Handler.SecurityObject; the last one made is the
''' session (Current) whose database clsUser's and clsFunction's shared lookups read.
''' A failed load is reported to the handler and leaves the user with no rights.
''' </summary>
Public Class clsSecurity

    Private Shared _typCurrent As clsSecurity

    Private ReadOnly _chlHandler As CentralHandlerLibrary.Handler
    Private ReadOnly _lUserID As Long
    Private ReadOnly _bIsSuperUser As Boolean
    Private ReadOnly _hsUserFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal lUserID As Long)
        _chlHandler = chlHandler
        _lUserID = lUserID

        Try
            Dim dbc As DBConnector.iDatabaseInterface = chlHandler.DatabaseObject
            Dim hshUser As New Hashtable From {{"@UserID", lUserID}}
            Dim dtsUser As DataSet = dbc.GetDataSet("SELECT [SuperUser] FROM [User] WHERE [ID] = @UserID", hshUser)
            If dbc.DatasetIsEmpty(dtsUser) = DBConnector.TrueFalseErrorType.Error Then Throw dbc.GetErrorException
            If dtsUser.Tables(0).Rows.Count = 1 Then
                _bIsSuperUser = Val(dtsUser.Tables(0).Rows(0)("SuperUser").ToString) = 1
            End If

            Dim sSQL As String = "SELECT DISTINCT F.[Code] " &
                                 " FROM [User_UserGroup] UUG " &
                                 " INNER JOIN [UserGroup_FunctionGroup] UGFG ON UGFG.[UserGroupID] = UUG.[UserGroupID] " &
                                 " INNER JOIN [Function_FunctionGroup] FFG ON FFG.[FunctionGroupID] = UGFG.[FunctionGroupID] " &
                                 " INNER JOIN [Function] F ON F.[ID] = FFG.[FunctionID] " &
                                 " WHERE UUG.[UserID] = @UserID"
            Dim dtsFunctions As DataSet = dbc.GetDataSet(sSQL, hshUser)
            If dbc.DatasetIsEmpty(dtsFunctions) = DBConnector.TrueFalseErrorType.Error Then Throw dbc.GetErrorException
            For Each drwFunction As DataRow In dtsFunctions.Tables(0).Rows
                _hsUserFunctions.Add(drwFunction("Code").ToString.Trim)
            Next
        Catch ex As Exception
            _bIsSuperUser = False
            _hsUserFunctions.Clear()
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        _typCurrent = Me
    End Sub

    ''' <summary>The session made last, or Nothing before any sign-in.</summary>
    Public Shared ReadOnly Property Current As clsSecurity
        Get
            Return _typCurrent
        End Get
    End Property

    ''' <summary>The current session's handler; throws when nobody has signed in.</summary>
    Friend Shared ReadOnly Property CurrentHandler As CentralHandlerLibrary.Handler
        Get
            If _typCurrent Is Nothing Then Throw New InvalidOperationException("No user has signed in: there is no security session.")
            Return _typCurrent._chlHandler
        End Get
    End Property

    Public ReadOnly Property UserID As Long
        Get
            Return _lUserID
        End Get
    End Property

    ''' <summary>True when the user's [User].SuperUser is 1: a super user may run every function.</summary>
    Public ReadOnly Property IsSuperUser As Boolean
        Get
            Return _bIsSuperUser
        End Get
    End Property

    ''' <summary>True when the user may run the function: a super user, or one of their groups holds it.</summary>
    Public Function Permission(ByVal sFunctionCode As String) As Boolean
        If _bIsSuperUser Then Return True
        Return _hsUserFunctions.Contains(If(sFunctionCode, "").Trim)
    End Function

    ''' <summary>True when this installation has the function (a [Function] row with that code), whoever holds it.</summary>
    Public Function FunctionExists(ByVal sFunctionCode As String) As Boolean
        Dim dbc As DBConnector.iDatabaseInterface = _chlHandler.DatabaseObject
        Dim dtsFunction As DataSet = dbc.GetDataSet("SELECT [ID] FROM [Function] WHERE [Code] = @Code", New Hashtable From {{"@Code", If(sFunctionCode, "").Trim}})
        If dbc.DatasetIsEmpty(dtsFunction) = DBConnector.TrueFalseErrorType.Error Then
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dbc.GetErrorException, MsgBoxStyle.Critical)
            Return False
        End If
        Return dtsFunction.Tables(0).Rows.Count > 0
    End Function

End Class
