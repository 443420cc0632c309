' Checks a user name and password against the User table. Then, depending on the requested level,
' it checks whether that user reaches a named function code through user groups and function
' groups. SupervisorLogin drives the flow: it calls GetUserRow for the stored row, compares
' passwords, then calls AuthenticateUser once or twice with the function code for the level. The
' confirmed user ID comes back through a ByRef parameter, which AuthenticateUser resets to 0 when
' access is denied. Failures are shown to the user through MLMsg_Handler message keys.
Imports CentralHandlerLibrary
Imports DBConnector
Public Class clsUserAuthentication

#Region "SupervisorLogin"

    ''' <summary>
    ''' Returns True only when the password matches and the level check passes. lConfirmedUserID is
    ''' set as soon as the password matches. It stays set even when the result is False for a level
    ''' that the Select does not cover, and it becomes 0 when a function check denies access.
    ''' </summary>
    Public Shared Function SupervisorLogin(ByVal sUserName As String, ByVal sPassword As String, ByVal RequiredAuthenticationLevel As EnumUserAuthenticationLevel, ByRef lConfirmedUserID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bAuthenticated As Boolean = False
        Try
            Dim dtvUsers As DataView
            Dim typUser As New ICS_Security.cls_User

            ' An empty user name returns False before any database access.
            If sUserName = "" Then
                ' You MUST enter Your user name.
                typConnection.chlHandler.MLMsg_Handler("frmLogin_2", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            typUser.Username = sUserName.Trim.ToUpper
            typUser.Password = sPassword.Trim
            ' The value compared with the stored Password column is the lower-cased, trimmed user
            ' name, a separator character and the trimmed password, passed to gEncryption.Encrypt.
            ' Stored values must be built the same way for a match.
            typUser.Password = typUser.Username.ToLower & "ý" & typUser.Password
            gEncryption.Encrypt(typUser.Password)
            ' The lookup uses the name as the caller passed it, not the trimmed upper-case form
            ' built above.
            dtvUsers = GetUserRow(sUserName, typConnection)

            ' Exactly one row is required. No row, a failed query and duplicate user names all
            ' give the same incorrect-login message.
            If (dtvUsers Is Nothing OrElse dtvUsers.Count <> 1) Then
                ' Incorrect login.  Please re-enter your User Name and Password.
                typConnection.chlHandler.MLMsg_Handler("frmLogin_1", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            If dtvUsers(0).Item("Password") = typUser.Password Then


                lConfirmedUserID = CLng(dtvUsers(0).Item("ID"))

                ' Normal needs only the password, and the other listed levels each need a function
                ' code. QualityAssuranceGeneral tries the general QA code first, and makes a
                ' second call with the supervisor code only when the first returns False.
                Select Case RequiredAuthenticationLevel
                    Case EnumUserAuthenticationLevel.Normal
                        bAuthenticated = True
                    Case EnumUserAuthenticationLevel.QualityAssuranceSupervisor
                        bAuthenticated = AuthenticateUser(lConfirmedUserID, "mnuQATouchScreenSupervisor", typConnection)
                    Case EnumUserAuthenticationLevel.QualityAssuranceGeneral
                        bAuthenticated = AuthenticateUser(lConfirmedUserID, "mnuFMLQualityAssurance", typConnection)
                        If Not bAuthenticated Then
                            bAuthenticated = AuthenticateUser(lConfirmedUserID, "mnuQATouchScreenSupervisor", typConnection)
                        End If
                    Case EnumUserAuthenticationLevel.POSManager
                        bAuthenticated = AuthenticateUser(lConfirmedUserID, "mnuPOSManagerOverride", typConnection)
                End Select

            Else

                ' Incorrect login.  Please re-enter your User Name and Password.
                typConnection.chlHandler.MLMsg_Handler("frmLogin_1", MsgBoxStyle.Exclamation)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bAuthenticated
    End Function

#End Region

#Region "AuthenticateUser"

    ''' <summary>
    ''' Grants access when a join from the user through User_UserGroup, UserGroup_FunctionGroup and
    ''' Function_FunctionGroup reaches a Function row with the given code. The INNER JOIN on
    ''' Function drops every path that does not end in that code, so any remaining row means access.
    ''' On denial, lUserID is set to 0 and the function's description is shown in a message.
    ''' </summary>
    Private Shared Function AuthenticateUser(ByRef lUserID As Long, ByVal sFunctionName As String, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bAuthenticated As Boolean = False

        Try
            Dim dtvUserFunctions As DataView
            Dim sSQLQuery As String = ""
            sSQLQuery = " SELECT "
            sSQLQuery &= "   U.ID as UserID"
            sSQLQuery &= "   ,U.Username "
            sSQLQuery &= "   ,U.Name "
            sSQLQuery &= "   ,UUG.UserGroupID "
            sSQLQuery &= "   ,UGFG.FunctionGroupID "
            sSQLQuery &= "   ,FFG.FunctionID "
            sSQLQuery &= "   ,F.Code "
            sSQLQuery &= "   ,F.Description "
            sSQLQuery &= " FROM [User] U"
            sSQLQuery &= " LEFT JOIN User_UserGroup UUG ON UUG.UserID = U.ID "
            sSQLQuery &= " LEFT JOIN UserGroup UG ON UG.ID = UUG.UserGroupID "
            sSQLQuery &= " LEFT JOIN UserGroup_FunctionGroup UGFG ON UGFG.UserGroupID = UG.ID "
            sSQLQuery &= " LEFT JOIN FunctionGroup FG ON FG.ID = UGFG.FunctionGroupID "
            sSQLQuery &= " LEFT JOIN Function_FunctionGroup FFG ON FFG.FunctionGroupID = UGFG.FunctionGroupID "
            sSQLQuery &= " INNER JOIN [Function] F ON (F.ID = FFG.FunctionID and F.Code = " & typConnection.dbcConnector.Str2SQL(sFunctionName) & ")"
            sSQLQuery &= " WHERE U.ID = " & lUserID.ToString

            dtvUserFunctions = typConnection.dbcConnector.GetDataView(sSQLQuery)
            If dtvUserFunctions Is Nothing Then
                lUserID = 0
                bAuthenticated = False
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            ' A super user skips the group check, but only for the ID of the user currently signed
            ' in to the handler, not for other credentials entered here.
            If dtvUserFunctions.Count > 0 OrElse (typConnection.chlHandler.SecurityObject.IsSuperUser AndAlso lUserID = typConnection.chlHandler.UserID) Then

                bAuthenticated = True

            Else
                lUserID = 0
                bAuthenticated = False
                ' The description for the message is looked up by the same function code used in
                ' the join.
                Dim sFunctionDescription As String = ICS_Security.clsFunction.GetFunction(" WHERE Code = " & typConnection.dbcConnector.Str2SQL(sFunctionName)).Description
                ' {0} need to be given access to this function before the function can be run.
                typConnection.chlHandler.MLMsg_Handler("clsUserAuthentication_1", MsgBoxStyle.Exclamation, sFunctionDescription)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bAuthenticated

    End Function

#End Region

#Region "Get Routines"

    ''' <summary>
    ''' Returns the matching User rows, including the stored Password column. If the query fails,
    ''' the connector's exception is reported and Nothing replaces the empty view.
    ''' </summary>
    Public Shared Function GetUserRow(ByVal sUserName As String, ByVal typConnection As clsConnectionVars) As DataView
        Dim dtvUser As New DataView

        Try
            Dim sSQLQuery As String = ""
            sSQLQuery = " SELECT " & vbCrLf
            sSQLQuery &= " U.ID " & vbCrLf
            sSQLQuery &= " ,U.Username " & vbCrLf
            sSQLQuery &= " ,U.Name " & vbCrLf
            sSQLQuery &= " ,U.Password " & vbCrLf
            sSQLQuery &= " FROM [User] U " & vbCrLf
            sSQLQuery &= " WHERE" & vbCrLf
            sSQLQuery &= Chr(9) & "U.Username = " & typConnection.dbcConnector.Str2SQL(sUserName) & vbCrLf


            dtvUser = typConnection.dbcConnector.GetDataView(sSQLQuery)
            If dtvUser Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvUser

    End Function

#End Region

End Class
