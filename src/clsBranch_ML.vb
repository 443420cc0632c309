''' <summary>
''' Builds and runs the SQL that keeps one Branch_ML row for each branch and language, holding the
''' branch's text fields. Update_Branch_ML is the entry point. It calls IsExist_Branch_ML, which
''' filters the SELECT builder on BranchID and LanguageID, and then chooses the UPDATE or the INSERT
''' builder and runs the result through ExecTransaction. The language always comes from
''' typConnection.chlHandler.Language.CurrentLanguageID at the moment of each call, so the check and
''' the chosen builder must run under the same current language. Builders return an empty string
''' when Code is empty and an EXEC LogCriticalError statement when building throws.
''' </summary>
Public Class clsBranch_ML
#Region "Insert"
    ''' <summary>
    ''' BranchID is filled from typBranch.ID, so the parent branch must already have its ID before
    ''' this row is inserted. An empty Code is reported through Err_Handler, and Exit Function
    ''' leaves the empty default from the next line as the result.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_Branch_ML(ByVal typBranch As cls_Branch, ByVal typConnection As clsConnectionVars) As String
        ' The empty string is the value Update_Branch_ML checks for to skip running anything.
        GetSQL_Insert_Branch_ML = ""
        Try
            With typBranch
                ' conditions
                If .Code = "" Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                            "[Code] cannot be empty.", MsgBoxStyle.Critical) : Exit Function
                ' SQL
                GetSQL_Insert_Branch_ML = " INSERT INTO [Branch_ML] " &
                                    " ( " &
                                    "  [Code] " &
                                    ", [Name] " &
                                    ", [ContactPerson] " &
                                    ", [Notes] " &
                                    ", [UserDef1] " &
                                    ", [UserDef2] " &
                                    ", [UserDef3] " &
                                    ", [UserDef4] " &
                                    ", [LanguageID] " &
                                    ", [BranchID] " &
                                    " ) " &
                                    " VALUES " &
                                    " ( " &
                                      "  " & typConnection.dbcConnector.Str2SQL(.Code) &
                                    ", " & typConnection.dbcConnector.Str2SQL(.Name) &
                                    ", " & typConnection.dbcConnector.Str2SQL(.ContactPerson) &
                                    ", " & typConnection.dbcConnector.Str2SQL(.Notes) &
                                    ", " & typConnection.dbcConnector.Str2SQL(.UserDef1) &
                                    ", " & typConnection.dbcConnector.Str2SQL(.UserDef2) &
                                    ", " & typConnection.dbcConnector.Str2SQL(.UserDef3) &
                                    ", " & typConnection.dbcConnector.Str2SQL(.UserDef4) &
                                    ", " & typConnection.chlHandler.Language.CurrentLanguageID &
                                    ", " & .ID &
                                    " ) "
            End With
        Catch ex As Exception
            ' The result is not empty here, so Update_Branch_ML passes this LogCriticalError call
            ' to ExecTransaction as if it were the insert.
            GetSQL_Insert_Branch_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region "Update"
    ''' <summary>
    ''' All text columns are rewritten, and LanguageID and BranchID are set to the same values the
    ''' WHERE clause matches, so the row keeps its key. For example, branch 7 in language 2 ends
    ''' with "WHERE [BranchID] = 7 AND [LanguageID] = 2". An empty Code returns an empty string,
    ''' just as the insert builder does.
    ''' </summary>
    Friend Shared Function GetSQL_Update_Branch_ML(ByVal typBranch As cls_Branch, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_Branch_ML = ""
        Try
            With typBranch
                ' conditions
                If .Code = "" Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                            "[Code] cannot be empty.", MsgBoxStyle.Critical) : Exit Function
                ' SQL
                GetSQL_Update_Branch_ML = " UPDATE [Branch_ML] " &
                                    " SET " &
                                    " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", " &
                                    " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ", " &
                                    " [ContactPerson] = " & typConnection.dbcConnector.Str2SQL(.ContactPerson) & ", " &
                                    " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", " &
                                    " [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1) & ", " &
                                    " [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2) & ", " &
                                    " [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3) & ", " &
                                    " [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4) & ", " &
                                    " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ", " &
                                    " [BranchID] = " & .ID & " " &
                                    " WHERE " &
                                    " [BranchID] " &
                                    " = " &
                                    .ID &
                                    " AND " &
                                    " [LanguageID] = " &
                                    typConnection.chlHandler.Language.CurrentLanguageID
            End With
        Catch ex As Exception
            GetSQL_Update_Branch_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region "Select"
    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must begin with a space and its own WHERE
    ''' or ORDER BY. With the default empty value, every row in every language is selected.
    ''' </summary>
    Friend Shared Function GetSQL_Branch_ML(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_Branch_ML = ""
        Try
            GetSQL_Branch_ML = " SELECT " &
                               "  [ID] " &
                               ", [Code] " &
                               ", [Name] " &
                               ", [ContactPerson] " &
                               ", [Notes] " &
                               ", [UserDef1] " &
                               ", [UserDef2] " &
                               ", [UserDef3] " &
                               ", [UserDef4] " &
                               ", [LanguageID] " &
                               ", [BranchID] " &
                               " FROM [Branch_ML] " &
                               sCondition
        Catch ex As Exception
            GetSQL_Branch_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region "Update multi-lingual Branch"
    ''' <summary>
    ''' Returns True only when ExecTransaction reports success. It returns False after an empty
    ''' Code, a failed execution or an exception. If the existence check errors, it returns False,
    ''' so the insert path is taken.
    ''' </summary>
    Friend Shared Function Update_Branch_ML(ByVal typBranch As cls_Branch, ByVal typConnection As clsConnectionVars) As Boolean
        Update_Branch_ML = False
        Try
            Dim sExceQuery As String = ""
            If IsExist_Branch_ML(typBranch.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                sExceQuery = GetSQL_Update_Branch_ML(typBranch, typConnection)
            Else
                sExceQuery = GetSQL_Insert_Branch_ML(typBranch, typConnection)
            End If
            ' An empty query means the builder rejected the branch and has already reported it, so
            ' the database is not touched and the result stays False.
            If sExceQuery = "" Then Exit Function
            If typConnection.dbcConnector.ExecTransaction(sExceQuery) Then
                Update_Branch_ML = True
            Else
                ' The connector's last exception is reported as the reason the statement failed.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region " Is Exist "
    ''' <summary>
    ''' Looks for a row with the given branch and language. An exception is reported and leaves the
    ''' default False.
    ''' </summary>
    Friend Shared Function IsExist_Branch_ML(ByVal lBranchID As Long, ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        IsExist_Branch_ML = False
        Try
            Dim sSQLcmd As String = ""
            sSQLcmd = GetSQL_Branch_ML(typConnection, " WHERE [BranchID] = " & lBranchID & " AND [LanguageID] = " & iLanguageID)
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQLcmd)
            ' DatasetIsEmpty answers whether the set is empty, so its False means at least one row
            ' exists and maps to True here. The Error case is reported and treated as not
            ' existing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
End Class
