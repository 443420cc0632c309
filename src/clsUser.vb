''' <summary>
''' Reads manager and identity data for users from the [User] table and the user-group tables. Every
''' method builds a SQL string, runs it through the connection's dbcConnector and, where a DataSet
''' comes back, checks it with DatasetIsEmpty. Exceptions and read errors go to
''' chlHandler.Err_Handler, and the caller gets a default instead: an empty DataView, 0 or an empty
''' string.
''' </summary>
Public Class clsUser

    ''' <summary>
    ''' Returns one row per manager of each group the user belongs to, with Username,
    ''' UsernameAndName and ID columns. A manager of two of the user's groups appears twice, since
    ''' nothing removes duplicates.
    ''' </summary>
    Public Shared Function GetManager(lUserID As Long, typConnection As clsConnectionVars, Optional bIncludeEmptyLineRecord As Boolean = False) As DataView

        Dim dvResult As DataView = New DataView

        Try

            Dim sSQL As String = ""

            ' The blank row, with ID 0, comes first so a list bound to the view can offer no
            ' selection. Its three columns match the main query so the UNION ALL lines up.
            If bIncludeEmptyLineRecord = True Then
                sSQL = "SELECT" & vbNewLine
                sSQL &= "	 '' AS Username " & vbNewLine
                sSQL &= "	,'' AS UsernameAndName " & vbNewLine
                sSQL &= "	, 0 AS ID " & vbNewLine
                sSQL &= " UNION ALL	" & vbNewLine
            End If

            sSQL &= " SELECT " & vbNewLine
            sSQL &= "	 Manager.Username " & vbNewLine
            ' Display text takes the form "[Username] - Name".
            sSQL &= "	,'[' + Manager.Username + '] - ' + Manager.Name As UsernameAndName " & vbNewLine
            sSQL &= "	,Manager.ID " & vbNewLine
            sSQL &= " FROM" & vbNewLine
            sSQL &= "	User_UserGroup U_UG" & vbNewLine
            ' lUserID is numeric, so it is appended as a plain literal.
            sSQL &= "	INNER JOIN UserGroup UG ON (U_UG.UserGroupID = UG.ID AND UserID = " & lUserID & ")" & vbNewLine
            sSQL &= "	LEFT JOIN [User] Manager ON UG.ManagerID = Manager.ID" & vbNewLine
            sSQL &= " WHERE" & vbNewLine
            ' Drops groups that have no manager, so the LEFT JOIN acts as an inner join here.
            sSQL &= "	Manager.ID IS NOT NULL" & vbNewLine

            dvResult = typConnection.dbcConnector.GetDataView(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' After an exception the empty DataView created at the top is returned.
        Return dvResult

    End Function


    ''' <summary>
    ''' Returns 0 both when the username is not found and when the read fails. When several rows
    ''' match, the first row's ID is taken.
    ''' </summary>
    Public Shared Function GetUserID(ByVal Username As String, ByVal typConnection As clsConnectionVars) As Long

        Dim strSQL As String = ""
        Dim intResult As Long = 0
        Dim tblUser As DataSet

        Try
            strSQL = "SELECT ID From"
            strSQL &= " [USER] "
            ' Doubling single quotes keeps a name containing an apostrophe a valid SQL string
            ' literal.
            strSQL &= (" WHERE Username = '" & Replace(Username, "'", "''") & "'")
            tblUser = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(tblUser)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return 0
                Case DBConnector.TrueFalseErrorType.True
                    Return 0
                Case DBConnector.TrueFalseErrorType.False
                    intResult = tblUser.Tables(0).Rows(0)("ID")
                    Return intResult
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return intResult

    End Function

    ''' <summary>
    ''' Returns an empty string when no user has this ID or the read fails. Only the non-empty case
    ''' reads the first row.
    ''' </summary>
    Public Shared Function GetUserUName(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Dim sResult As String = ""
        Dim tblUser As DataSet

        Try
            sSQL = "SELECT Username "
            sSQL &= " From [USER] "
            sSQL &= (" WHERE ID = " & lID)
            tblUser = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(tblUser)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    sResult = tblUser.Tables(0).Rows(0)("Username")
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Works the same way as GetUserUName but reads the Email column, with the same empty-string
    ''' fallback.
    ''' </summary>
    Public Shared Function GetUserEmail(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Dim sResult As String = ""
        Dim tblUser As DataSet

        Try
            sSQL = "SELECT Email "
            sSQL &= " From [USER] "
            sSQL &= (" WHERE ID = " & lID)
            tblUser = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(tblUser)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    sResult = tblUser.Tables(0).Rows(0)("Email")
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

End Class
