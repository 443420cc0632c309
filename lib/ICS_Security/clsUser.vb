''' <summary>
''' Looks users up in the [User] table. The shared lookups read the database of the signed-in
''' session (clsSecurity.Current) and throw when there is none; a database failure is reported to
''' that session's handler. A user that isn't found comes back as an empty cls_User.
''' </summary>
Public Class clsUser

    Private Const UserColumns As String = "[ID], [Username], [Name], [Password], [Email], [AuthorisationLevelID], [DefaultWarehouseID], [DefaultDepotID]"

    ''' <summary>The user with this ID.</summary>
    Public Shared Function GetUser(ByVal lUserID As Long) As cls_User
        Dim typUser As New cls_User
        Dim drwUser As DataRow = ReadUserRow(clsSecurity.CurrentHandler, lUserID)
        If drwUser IsNot Nothing Then Fill(typUser, drwUser)
        Return typUser
    End Function

    ''' <summary>Fills typUser with the user that typSearch finds; False when none is found.</summary>
    Public Shared Function LoadUserDetail(ByRef typUser As cls_User, ByVal typSearch As cls_SearchUser_OptionTypes) As Boolean
        If typUser Is Nothing Then typUser = New cls_User
        Select Case typSearch.SearchType
            Case SearchUser_Types.ID
                Dim drwUser As DataRow = ReadUserRow(clsSecurity.CurrentHandler, CLng(Val(typSearch.SearchKey)))
                If drwUser Is Nothing Then Return False
                Fill(typUser, drwUser)
                Return True
        End Select
        Return False
    End Function

    ''' <summary>The ID of the user's PURCHASE_ORDER_AUTH_LEVEL parameter; 0 when the user has none.</summary>
    Public Shared Function GetAuthorisationLevelID(ByVal lUserID As Long) As Long
        Return GetUser(lUserID).AuthorisationLevelID
    End Function

    ''' <summary>
    ''' Finds one user by ID, by user name (sCode) or by name (sDescription), as eSearch says
    ''' (AdvancedTextBox.eSearchField: 1 ID, 2 Code, 3 Description), and fills lID, sCode with the
    ''' user name and sDescription with the name. True only for exactly one match; otherwise the
    ''' values are left as they were.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                               Optional ByVal sSearch1 As String = "", Optional ByVal sSearch2 As String = "",
                               Optional ByVal eSearch As Integer = 1,
                               Optional ByVal chlHandler As CentralHandlerLibrary.Handler = Nothing) As Boolean
        If chlHandler Is Nothing Then chlHandler = clsSecurity.CurrentHandler
        Try
            Dim dbc As DBConnector.iDatabaseInterface = chlHandler.DatabaseObject
            Dim sSQL As String = "SELECT " & UserColumns & " FROM [User] WHERE "
            Select Case eSearch
                Case 1
                    sSQL &= "[ID] = @Value"
                Case 2
                    sSQL &= "[Username] = @Value"
                Case 3
                    sSQL &= "[Name] = @Value"
                Case Else
                    Return False
            End Select

            Dim oValue As Object = If(eSearch = 1, CObj(lID), If(eSearch = 2, CObj(sCode), CObj(sDescription)))
            Dim dtsUser As DataSet = dbc.GetDataSet(sSQL, New Hashtable From {{"@Value", oValue}})
            If dbc.DatasetIsEmpty(dtsUser) = DBConnector.TrueFalseErrorType.Error Then Throw dbc.GetErrorException
            If dtsUser.Tables(0).Rows.Count <> 1 Then Return False

            With dtsUser.Tables(0).Rows(0)
                lID = CLng(.Item("ID"))
                sCode = .Item("Username").ToString
                sDescription = .Item("Name").ToString
            End With
            Return True
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>The [User] row with this ID, or Nothing when there is none or the read failed (reported).</summary>
    Private Shared Function ReadUserRow(ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal lUserID As Long) As DataRow
        Try
            Dim dbc As DBConnector.iDatabaseInterface = chlHandler.DatabaseObject
            Dim dtsUser As DataSet = dbc.GetDataSet("SELECT " & UserColumns & " FROM [User] WHERE [ID] = @UserID", New Hashtable From {{"@UserID", lUserID}})
            If dbc.DatasetIsEmpty(dtsUser) = DBConnector.TrueFalseErrorType.Error Then Throw dbc.GetErrorException
            If dtsUser.Tables(0).Rows.Count = 0 Then Return Nothing
            Return dtsUser.Tables(0).Rows(0)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    Private Shared Sub Fill(ByVal typUser As cls_User, ByVal drwUser As DataRow)
        typUser.Username = Text(drwUser("Username"))
        typUser.Name = Text(drwUser("Name"))
        typUser.Password = Text(drwUser("Password"))
        typUser.Email = Text(drwUser("Email"))
        typUser.AuthorisationLevelID = Number(drwUser("AuthorisationLevelID"))
        typUser.DefaultWarehouseID = Number(drwUser("DefaultWarehouseID"))
        typUser.DefaultDepotID = Number(drwUser("DefaultDepotID"))
    End Sub

    Private Shared Function Text(ByVal oValue As Object) As String
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        Return oValue.ToString
    End Function

    Private Shared Function Number(ByVal oValue As Object) As Long
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
        Return CLng(oValue)
    End Function

End Class
