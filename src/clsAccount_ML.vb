' Builds SQL text for the FMS_Account_ML table, which holds an account's number and name for each
' language, and saves one row for the session's current language. Update_FMS_Account_ML is the
' entry point. It calls IsExist_FMS_Account_ML, which uses the SELECT builder filtered on account
' ID and language, and then runs either the UPDATE or the INSERT builder through the connector.
' The language always comes from chlHandler.Language.CurrentLanguageID, never from the account
' object. Each builder reports problems through chlHandler.Err_Handler. On an empty AccountNo a
' builder returns an empty string, and on an exception it returns an EXEC LogCriticalError
' statement instead of the query.
Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsAccount_ML
#Region "    Import ML Data"

    ''' <summary>
    ''' Returns INSERT text for one language row of the account. The FMS_AccountID column is filled
    ''' from the account's ID, so that ID has to be set before this runs. If AccountNo is empty, the
    ''' problem is reported and an empty string comes back.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_Account_ML(ByVal typFMS_Account As cls_FMS_Account, ByVal typConnection As clsConnectionVars) As String
        Dim sInsertString As String = ""
        Try
            With typFMS_Account
                'Validate
                If .AccountNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[AccountNo] cannot be empty.", vbCritical)
                    ' The empty string reaches the caller unchanged; Update_FMS_Account_ML hands
                    ' it straight to ExecSQL.
                    Return sInsertString
                End If
                'Construct SQL
                sInsertString = " INSERT INTO [FMS_Account_ML] "
                sInsertString &= " ( "
                sInsertString &= "  [FMS_AccountID] "
                sInsertString &= ", [AccountNo] "
                sInsertString &= ", [AccountName] "
                sInsertString &= ", [LanguageID] "
                sInsertString &= " ) "
                sInsertString &= " VALUES "
                sInsertString &= " ( "
                sInsertString &= "  " & .ID
                ' Only the text columns go through Str2SQL; the account ID and the language ID are
                ' appended as bare numbers.
                sInsertString &= ", " & typConnection.dbcConnector.Str2SQL(.AccountNo)
                sInsertString &= ", " & typConnection.dbcConnector.Str2SQL(.AccountName)
                ' The language is taken from the session, so saving the same account under another
                ' current language adds a separate row rather than changing this one.
                sInsertString &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sInsertString &= " ) "
            End With
        Catch ex As Exception
            ' After an exception the partly built text is discarded and a call to LogCriticalError
            ' naming this method is returned, so a caller that executes the result runs the
            ' logging procedure instead of a broken statement.
            sInsertString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sInsertString
    End Function

    ''' <summary>
    ''' Matches on both FMS_AccountID and the current LanguageID, so only that language's row
    ''' changes. If no such row exists, the statement updates nothing, which is why
    ''' Update_FMS_Account_ML checks for existence first.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_Account_ML(ByVal typFMS_Account As cls_FMS_Account, ByVal typConnection As clsConnectionVars) As String
        Dim sUpdateString As String = ""
        Try
            With typFMS_Account
                'Validate
                If .AccountNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[AccountNo] cannot be empty.", vbCritical)
                    Return sUpdateString
                End If
                'Construct SQL
                sUpdateString = " UPDATE [FMS_Account_ML] "
                sUpdateString &= " SET "
                sUpdateString &= " [AccountNo] = " & typConnection.dbcConnector.Str2SQL(.AccountNo) & ", "
                ' The trailing space keeps the name value apart from the WHERE keyword that
                ' follows.
                sUpdateString &= " [AccountName] = " & typConnection.dbcConnector.Str2SQL(.AccountName) & " "
                sUpdateString &= " WHERE "
                sUpdateString &= " [FMS_AccountID] = " & .ID
                sUpdateString &= " AND "
                sUpdateString &= " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " "
            End With
        Catch ex As Exception
            sUpdateString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sUpdateString
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it needs its own leading space and
    ''' keyword, for example " WHERE ...". With the default empty condition, the query returns the
    ''' rows for every account and every language.
    ''' </summary>
    Public Shared Function GetSQL_FMS_Account_ML(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sReturnString As String = ""
        Try
            sReturnString = " SELECT "
            sReturnString &= "  [ID] "
            sReturnString &= ", [FMS_AccountID] "
            sReturnString &= ", [AccountNo] "
            sReturnString &= ", [AccountName] "
            sReturnString &= ", [LanguageID] "
            sReturnString &= " FROM [FMS_Account_ML] "
            sReturnString &= sCondition
        Catch ex As Exception
            sReturnString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sReturnString
    End Function

    ''' <summary>
    ''' Performs an upsert and returns True only when ExecSQL reports success. Example: for account
    ''' ID 12 in language 1 with an existing row, it runs UPDATE ... WHERE [FMS_AccountID] = 12 AND
    ''' [LanguageID] = 1; with no existing row, it runs an INSERT with the values 12, number, name,
    ''' 1.
    ''' </summary>
    Public Shared Function Update_FMS_Account_ML(ByVal typFMS_Account As cls_FMS_Account, ByVal typConnection As clsConnectionVars) As Boolean
        Update_FMS_Account_ML = False
        Try
            Dim sSQLString As String = ""
            ' The existence check also returns False after a database error, so a failed lookup
            ' sends the code down the INSERT branch.
            If IsExist_FMS_Account_ML(typFMS_Account.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                sSQLString = GetSQL_Update_FMS_Account_ML(typFMS_Account, typConnection)
            Else
                sSQLString = GetSQL_Insert_FMS_Account_ML(typFMS_Account, typConnection)
            End If
            ' Whatever the builder returned is executed here, including an empty string or the
            ' LogCriticalError text.
            If typConnection.dbcConnector.ExecSQL(sSQLString) Then
                Update_FMS_Account_ML = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Maps the connector's three-way result: an empty dataset gives False, rows give True, and an
    ''' error gives False after it is reported. As a result, callers cannot tell a lookup failure
    ''' from "no row".
    ''' </summary>
    Public Shared Function IsExist_FMS_Account_ML(ByVal lFMS_AccountID As Long, ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        IsExist_FMS_Account_ML = False
        Try
            Dim sSQLString As String = ""
            Dim dsDataSet As DataSet
            'Construct SQL
            sSQLString = GetSQL_FMS_Account_ML(typConnection, " WHERE [FMS_AccountID] = " & lFMS_AccountID & " AND [LanguageID] = " & iLanguageID)
            dsDataSet = typConnection.dbcConnector.GetDataSet(sSQLString)
            'Check if data is found
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    'Problem with dataset
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    'DataSet Empty - no record found
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    'Data Found - record exists
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
        ' Reached only if DatasetIsEmpty returns a value that none of the three cases match.
        Return False
    End Function

#End Region
End Class
