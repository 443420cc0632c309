''' <summary>
''' Builds SQL text for the Employee_ML table, whose rows hold an employee number and a name for
''' each EmployeeID and LanguageID pair, and saves the current-language row. Update_Employee_ML
''' first calls IsExist_Employee_ML, which builds a filtered SELECT through GetSQL_Employee_ML. It
''' then picks the update or insert builder and runs the result through ExecTransaction. Each
''' builder returns its SQL as a string; if it throws, it passes the exception to Err_Handler and
''' returns an EXEC LogCriticalError call that names the method.
''' </summary>
Public Class clsEmployee_ML

    Public Shared Function GetSQL_Insert_Employee_ML(ByVal typEmployee As cls_Employee, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typEmployee
                strSQL = " INSERT INTO [Employee_ML] "
                strSQL &= " ( "
                strSQL &= "  [EmployeeNo] "
                strSQL &= ", [Name] "
                strSQL &= ", [EmployeeID] "
                strSQL &= ", [LanguageID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' The text fields pass through Str2SQL before they are joined. The numeric ID and
                ' language ID are appended directly as their string form.
                strSQL &= "  " & typConnection.dbcConnector.Str2SQL(.EmployeeNo)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQL &= ", " & .ID
                ' LanguageID comes from the connection's current language, not from typEmployee,
                ' so the row is written for whatever language is active when the call is made.
                strSQL &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                strSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure, the caller still gets a runnable statement that logs this method's name,
            ' instead of a half-built INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    Public Shared Function GetSQL_Update_Employee_ML(ByVal typEmployee As cls_Employee, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typEmployee
                strSQL = " UPDATE [Employee_ML] "
                strSQL &= " SET "
                strSQL &= "  [EmployeeNo] = " & typConnection.dbcConnector.Str2SQL(.EmployeeNo)
                strSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQL &= " WHERE "
                strSQL &= " [EmployeeID] "
                strSQL &= " = "
                strSQL &= .ID
                ' The LanguageID filter limits the update to the current-language row. Rows for
                ' the same employee in other languages keep their values.
                strSQL &= " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    Public Shared Function GetSQL_Delete_Employee_ML(ByVal typEmployee As cls_Employee, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            ' Unlike the update, the delete has no LanguageID filter. For employee 7 with rows for
            ' languages 1 and 2, both rows are removed.
            strSQL = " DELETE [Employee_ML] "
            strSQL &= " WHERE "
            strSQL &= " [EmployeeID] = " & typEmployee.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    Public Shared Function GetSQL_Employee_ML(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [EmployeeNo] "
            strSQL &= ", [Name] "
            strSQL &= ", [EmployeeID] "
            strSQL &= ", [LanguageID] "
            strSQL &= " FROM [Employee_ML] "
            ' sCondition is appended verbatim after the FROM clause, so it must begin with a space
            ' and its own WHERE, as IsExist_Employee_ML does. The default empty string selects
            ' every row.
            strSQL &= sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    Public Shared Function Update_Employee_ML(ByVal typEmployee As cls_Employee, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            ' If the existence check hit an error, it returns False, so this falls through to the
            ' INSERT branch.
            Select Case IsExist_Employee_ML(typEmployee.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection)
                Case True   'UPDATE
                    strSQL = clsEmployee_ML.GetSQL_Update_Employee_ML(typEmployee, typConnection)
                Case False  'INSERT
                    strSQL = clsEmployee_ML.GetSQL_Insert_Employee_ML(typEmployee, typConnection)
            End Select

            ' bReturn becomes True only when the transaction succeeds. Otherwise the connector's
            ' stored exception is reported and False is returned.
            If typConnection.dbcConnector.ExecTransaction(strSQL) Then
                bReturn = True
            Else
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    Public Shared Function IsExist_Employee_ML(ByVal lEmployeeID As Long, ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim strSQL As String = ""
            Dim dsData As DataSet
            Dim strCondition As String = ""

            ' For example, lEmployeeID 42 and iLanguageID 2 produce " WHERE [EmployeeID] = 42 AND
            ' [LanguageID] = 2".
            strCondition = " WHERE [EmployeeID] = " & lEmployeeID
            strCondition &= " AND [LanguageID] = " & iLanguageID

            strSQL = clsEmployee_ML.GetSQL_Employee_ML(typConnection, strCondition)
            dsData = typConnection.dbcConnector.GetDataSet(strSQL)

            ' DatasetIsEmpty gives a three-way answer, so the mapping is inverted: not empty
            ' (False) means the row exists. An error is reported and treated as not existing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    bReturn = False
                Case DBConnector.TrueFalseErrorType.False
                    bReturn = True
                Case DBConnector.TrueFalseErrorType.True
                    bReturn = False
            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

End Class
