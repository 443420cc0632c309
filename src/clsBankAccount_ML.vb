' Builds and runs SQL for the per-language rows of a bank account's text fields in
' FMS_BankAccount_ML, keyed by the account ID and the current language ID from
' typConnection.chlHandler.Language. Update_FMS_BankAccount_ML is the entry point: it asks
' IsExist_FMS_BankAccount_ML whether a row exists for that pair, picks the UPDATE or INSERT
' builder, and runs the resulting text through ExecSQL. IsExist_FMS_BankAccount_ML reuses the
' SELECT builder by passing it a WHERE condition. If a builder throws, it reports to Err_Handler
' and returns an EXEC LogCriticalError statement instead of SQL, so the caller still gets
' executable text.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsBankAccount_ML

#Region "SQL-Statements"

#Region "GetSQL_"

    ''' <summary>
    ''' The account's ID becomes BankAccountID and is concatenated as a bare number, while the text
    ''' fields go through Str2SQL. For ID 42 and language 1, the statement ends with VALUES ( 42,
    ''' ..., 1 ). The table's own ID column is not supplied.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_FMS_BankAccount_ML(ByVal typFMS_BankAccount As cls_FMS_BankAccount,
                                                            ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try
            With typFMS_BankAccount
                sSql = " INSERT INTO [FMS_BankAccount_ML] "

                sSql &= " ( "
                sSql &= "  [BankAccountID] "
                sSql &= ", [Code] "
                sSql &= ", [Description] "
                sSql &= ", [BSBNo] "
                sSql &= ", [AccountNo] "
                sSql &= ", [AccountName] "
                sSql &= ", [Notes] "
                sSql &= ", [LanguageID] "
                sSql &= " ) "

                sSql &= " VALUES "
                sSql &= " ( "
                sSql &= "  " & .ID
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.Code)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.BSBNo)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.AccountNo)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.AccountName)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSql &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sSql &= " ) "

            End With

        Catch ex As Exception
            ' For this method the fallback text is EXEC LogCriticalError
            ' 'GetSQL_Insert_FMS_BankAccount_ML'. When Update_FMS_BankAccount_ML executes it, the
            ' failure is logged in the database rather than a half-built insert being run.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sSql
    End Function

    ''' <summary>
    ''' The WHERE clause matches both BankAccountID and the current language. For account 42 under
    ''' language 2, only the language-2 row changes, and rows for other languages of the same
    ''' account stay as they are.
    ''' </summary>
    Friend Shared Function GetSQL_Update_FMS_BankAccount_ML(ByVal typFMS_BankAccount As cls_FMS_BankAccount,
                                                            ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try
            With typFMS_BankAccount
                sSql = " UPDATE [FMS_BankAccount_ML] "
                sSql &= " SET "
                sSql &= " [BankAccountID]" & " = " & .ID & ", "
                sSql &= " [Code]" & " = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
                sSql &= " [Description]" & " = " & typConnection.dbcConnector.Str2SQL(.Description) & ", "
                sSql &= " [BSBNo]" & " = " & typConnection.dbcConnector.Str2SQL(.BSBNo) & ", "
                sSql &= " [AccountNo]" & " = " & typConnection.dbcConnector.Str2SQL(.AccountNo) & ", "
                sSql &= " [AccountName]" & " = " & typConnection.dbcConnector.Str2SQL(.AccountName) & ", "
                sSql &= " [Notes]" & " = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
                ' This is the last SET column, so it ends with a space rather than a comma before
                ' WHERE.
                sSql &= " [LanguageID]" & " = " & typConnection.chlHandler.Language.CurrentLanguageID & " "
                sSql &= " WHERE "
                sSql &= " [BankAccountID] "
                sSql &= " = "
                sSql &= .ID & " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sSql
    End Function

    ''' <summary>
    ''' The condition is appended verbatim after FROM. It must therefore carry its own leading space
    ''' and keyword, for example " WHERE [BankAccountID] = 42". The empty default selects every row
    ''' of the table.
    ''' </summary>
    Friend Shared Function GetSQL_FMS_BankAccount_ML(ByVal typConnection As clsConnectionVars,
                                                     Optional ByVal sCondition As String = "") As String
        Dim sSql As String = ""

        Try
            sSql = " SELECT "

            sSql &= "  [ID] "
            sSql &= ", [BankAccountID] "
            sSql &= ", [Code] "
            sSql &= ", [Description] "
            sSql &= ", [BSBNo] "
            sSql &= ", [AccountNo] "
            sSql &= ", [AccountName] "
            sSql &= ", [Notes] "
            sSql &= ", [LanguageID] "

            sSql &= " FROM [FMS_BankAccount_ML] "

            sSql &= sCondition

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sSql
    End Function

#End Region

#Region "Update_..."

    ''' <summary>
    ''' This is an insert-or-update for the current language. It returns True only when ExecSQL
    ''' reports success; otherwise the connector's last exception goes to Err_Handler and the result
    ''' is False.
    ''' </summary>
    Friend Shared Function Update_FMS_BankAccount_ML(ByVal typBankAccount As cls_FMS_BankAccount,
                                                     ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False

        Try
            Dim sSQL As String = ""

            ' IsExist_FMS_BankAccount_ML returns False both when no row exists and when its query
            ' fails. In either case this falls through to the INSERT path.
            If IsExist_FMS_BankAccount_ML(typBankAccount.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) = True Then
                'Update
                sSQL = GetSQL_Update_FMS_BankAccount_ML(typBankAccount, typConnection)
            Else
                'Insert
                sSQL = GetSQL_Insert_FMS_BankAccount_ML(typBankAccount, typConnection)
            End If

            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                bOK = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException())
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return bOK
    End Function

#End Region

#Region "IsExist_..."

    ''' <summary>
    ''' Returns True only when DatasetIsEmpty answers False, meaning at least one row matched. An
    ''' empty result and an error both give False; an error is also reported through Err_Handler.
    ''' </summary>
    Friend Shared Function IsExist_FMS_BankAccount_ML(ByVal lBankAccountID As Long,
                                                      ByVal iLanguageID As Integer,
                                                      ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False

        Try
            Dim sSql As String = ""
            sSql = GetSQL_FMS_BankAccount_ML(typConnection,
                                             " WHERE [BankAccountID] = " & lBankAccountID & " AND [LanguageID] = " & iLanguageID)

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSql)

            ' The three-state result separates "no rows" from a query that failed, which a plain
            ' Boolean could not do.
            Dim typResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(ds)

            If typResult = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException())
            ElseIf typResult = TrueFalseErrorType.False Then
                bOK = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return bOK
    End Function

#End Region

#End Region

End Class
