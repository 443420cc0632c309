' Reads and writes Creditor_ML, which holds a creditor's language-dependent text with one row per
' creditor and language ID. Every write targets chlHandler.Language.CurrentLanguageID.
' Update_Creditor_ML is the write path: it asks IsExist_Creditor_ML whether a row exists for that
' creditor and language, picks the update or insert builder, and runs the result through
' ExecTransaction. Text values pass through the connector's Str2SQL before concatenation, while
' the ID values are appended as bare numbers.
Imports System.Reflection
Imports DBConnector

Public Class clsCreditor_ML


    ''' <summary>
    ''' The column list and the value list must stay in the same order. CreditorID comes from the
    ''' creditor's ID and LanguageID from the current language.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Creditor_ML(ByVal typCreditor As cls_Creditor, _
                                                   ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_Creditor_ML = ""
        Try
            With typCreditor
                GetSQL_Insert_Creditor_ML = " INSERT INTO [Creditor_ML] "
                GetSQL_Insert_Creditor_ML &= " ( "
                GetSQL_Insert_Creditor_ML &= "  [Code] "
                GetSQL_Insert_Creditor_ML &= ", [Name] "
                GetSQL_Insert_Creditor_ML &= ", [PostalContactPerson] "
                GetSQL_Insert_Creditor_ML &= ", [OperationalContactPerson] "
                GetSQL_Insert_Creditor_ML &= ", [Notes] "
                GetSQL_Insert_Creditor_ML &= ", [UserDef1] "
                GetSQL_Insert_Creditor_ML &= ", [UserDef2] "
                GetSQL_Insert_Creditor_ML &= ", [UserDef3] "
                GetSQL_Insert_Creditor_ML &= ", [UserDef4] "
                GetSQL_Insert_Creditor_ML &= ", [CompBranch] "
                GetSQL_Insert_Creditor_ML &= ", [CreditorID] "
                GetSQL_Insert_Creditor_ML &= ", [LanguageID] "
                GetSQL_Insert_Creditor_ML &= " ) "
                GetSQL_Insert_Creditor_ML &= " VALUES "
                GetSQL_Insert_Creditor_ML &= " ( "
                GetSQL_Insert_Creditor_ML &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Insert_Creditor_ML &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Insert_Creditor_ML &= ", " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson)
                GetSQL_Insert_Creditor_ML &= ", " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson)
                GetSQL_Insert_Creditor_ML &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_Creditor_ML &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                GetSQL_Insert_Creditor_ML &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                GetSQL_Insert_Creditor_ML &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                GetSQL_Insert_Creditor_ML &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                GetSQL_Insert_Creditor_ML &= ", " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                GetSQL_Insert_Creditor_ML &= ", " & .ID
                GetSQL_Insert_Creditor_ML &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                GetSQL_Insert_Creditor_ML &= " ) "

            End With
        Catch ex As Exception
            ' On failure the returned text is an EXEC LogCriticalError call, which
            ' Update_Creditor_ML would then execute.
            GetSQL_Insert_Creditor_ML = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Keys the update on both CreditorID and LanguageID, so rows for other languages are
    ''' untouched. For example, creditor 15 in language 2 ends with "WHERE [CreditorID] = 15 AND
    ''' [LanguageID] = 2".
    ''' </summary>
    Public Shared Function GetSQL_Update_Creditor_ML(ByVal typCreditor As cls_Creditor, _
                                                    ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_Creditor_ML = ""
        Try
            With typCreditor
                GetSQL_Update_Creditor_ML = " UPDATE [Creditor_ML] "
                GetSQL_Update_Creditor_ML &= " SET "
                GetSQL_Update_Creditor_ML &= " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
                GetSQL_Update_Creditor_ML &= " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ", "
                GetSQL_Update_Creditor_ML &= " [PostalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson) & ", "
                GetSQL_Update_Creditor_ML &= " [OperationalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson) & ", "
                GetSQL_Update_Creditor_ML &= " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
                GetSQL_Update_Creditor_ML &= " [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1) & ", "
                GetSQL_Update_Creditor_ML &= " [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2) & ", "
                GetSQL_Update_Creditor_ML &= " [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3) & ", "
                GetSQL_Update_Creditor_ML &= " [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4) & ", "
                ' This is the last SET item and has no trailing comma. Adding a column means
                ' moving the comma as well.
                GetSQL_Update_Creditor_ML &= " [CompBranch] = " & typConnection.dbcConnector.Str2SQL(.CompBranch) & " "
                GetSQL_Update_Creditor_ML &= " WHERE "
                GetSQL_Update_Creditor_ML &= " [CreditorID] = " & .ID
                GetSQL_Update_Creditor_ML &= " AND "
                GetSQL_Update_Creditor_ML &= " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With
        Catch ex As Exception
            GetSQL_Update_Creditor_ML = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The condition comes first here, unlike GetSQL_CreditorGLAccount. It is appended directly
    ''' after FROM, so it must start with WHERE.
    ''' </summary>
    Public Shared Function GetSQL_Creditor_ML(ByVal sCondition As String, _
                                             ByVal typConnection As clsConnectionVars) As String
        GetSQL_Creditor_ML = ""
        Try
            GetSQL_Creditor_ML = " SELECT "
            GetSQL_Creditor_ML &= "  [ID] "
            GetSQL_Creditor_ML &= ", [Code] "
            GetSQL_Creditor_ML &= ", [Name] "
            GetSQL_Creditor_ML &= ", [PostalContactPerson] "
            GetSQL_Creditor_ML &= ", [OperationalContactPerson] "
            GetSQL_Creditor_ML &= ", [Notes] "
            GetSQL_Creditor_ML &= ", [UserDef1] "
            GetSQL_Creditor_ML &= ", [UserDef2] "
            GetSQL_Creditor_ML &= ", [UserDef3] "
            GetSQL_Creditor_ML &= ", [UserDef4] "
            GetSQL_Creditor_ML &= ", [CompBranch] "
            GetSQL_Creditor_ML &= ", [CreditorID] "
            GetSQL_Creditor_ML &= ", [LanguageID] "
            GetSQL_Creditor_ML &= " FROM [Creditor_ML] "
            GetSQL_Creditor_ML &= sCondition
        Catch ex As Exception
            GetSQL_Creditor_ML = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Performs an insert-or-update for the current language and returns True only when
    ''' ExecTransaction succeeds.
    ''' </summary>
    Public Shared Function Update_Creditor_ML(ByVal typCreditor As cls_Creditor, _
                                             ByVal typConnection As clsConnectionVars) As Boolean
        Update_Creditor_ML = False 'initialise the function to false
        Try
            Dim stSQL As String = "" 'declare and empty the sql string
            ' If the existence check itself fails, it returns False, so this path falls through to
            ' an insert.
            If IsExist_Creditor_ML(typCreditor.ID, _
                                typConnection.chlHandler.Language.CurrentLanguageID, _
                                typConnection) Then
                stSQL = GetSQL_Update_Creditor_ML(typCreditor, typConnection) 'load the sql string with the update sql to run
            Else
                stSQL = GetSQL_Insert_Creditor_ML(typCreditor, typConnection) 'load the sql string with the insert sql to run
            End If

            If typConnection.dbcConnector.ExecTransaction(stSQL) Then 'run the sql
                Update_Creditor_ML = True 'Running the sql is successful then return true
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function IsExist_Creditor_ML(ByVal lCreditorID As Long, _
                                              ByVal iLanguageID As Integer, _
                                              ByVal typConnection As clsConnectionVars) As Boolean


        '' The sql String
        Dim stSQL As String = ""
        ''declare the dataset
        Dim dtsIsExist As DataSet

        'initialise the function to false
        IsExist_Creditor_ML = False
        Try
            ' Reuses the SELECT builder with a WHERE on both keys.
            stSQL = GetSQL_Creditor_ML(" WHERE [CreditorID] = " & lCreditorID & " AND [LanguageID] = " & iLanguageID, typConnection)
            dtsIsExist = typConnection.dbcConnector.GetDataSet(stSQL)
            '' test the dataset
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsIsExist)
                ' A failed fetch is reported and treated as "no row".
                Case TrueFalseErrorType.Error
                    ''the dataset has not fetched records due to an error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    IsExist_Creditor_ML = False
                ' DatasetIsEmpty returning False means the set is not empty, so a matching row
                ' exists.
                Case TrueFalseErrorType.False
                    'there ia a result
                    IsExist_Creditor_ML = True
                ' True means the query ran but found no rows.
                Case TrueFalseErrorType.True
                    IsExist_Creditor_ML = False
            End Select
            ' Leaves with the value chosen above. The final assignment below is reached only after
            ' the Catch has run.
            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            IsExist_Creditor_ML = False
        End Try
        IsExist_Creditor_ML = False
    End Function

End Class
