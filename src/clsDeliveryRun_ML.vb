''' <summary>
''' Builds and runs the SQL that keeps one row in DeliveryRun_ML for each delivery run and language,
''' holding that run's Code and Description. Update_DeliveryRun_ML is the entry point. It asks
''' IsExist_DeliveryRun_ML whether a row exists for the run's ID and the current language, then runs
''' either the UPDATE or the INSERT builder and executes the result as a transaction. Each method
''' uses the shared connection object: its connector builds and runs SQL, and its handler supplies
''' the current language and reports errors. If a SQL builder hits an exception, it reports it and
''' returns an EXEC LogCriticalError statement instead.
''' </summary>
Public Class clsDeliveryRun_ML
    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_DeliveryRun_ML(ByVal typDeliveryRun As cls_DeliveryRun, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_DeliveryRun_ML = ""
        Try
            With typDeliveryRun
                GetSQL_Insert_DeliveryRun_ML = " INSERT INTO [DeliveryRun_ML] "
                GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & " ( "
                GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & "  [Code] "
                GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & ", [Description] "
                GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & ", [DeliveryRunID] "
                GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & ", [LanguageID] "
                GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & " ) "
                GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & " VALUES "
                GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & " ( "
                ' Code and Description are text, so they go through the connector's Str2SQL. ID
                ' and language ID are numbers and are concatenated as they are.
                GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & "  " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' The run's own ID becomes the foreign key, which pairs with LanguageID to
                ' identify the row.
                GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & ", " & .ID ''And we insert the DeliveryRunID into the DeliveryRunID.
                ' The language comes from the handler's current setting, not from typDeliveryRun.
                ' So the row is written for whichever language is active when this is called.
                GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & ", " & typConnection.chlHandler.Language.CurrentLanguageID
                GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a statement that logs this method's name, not a partial
            ' INSERT. Update_DeliveryRun_ML executes it like any other SQL.
            GetSQL_Insert_DeliveryRun_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_DeliveryRun_ML(ByVal typDeliveryRun As cls_DeliveryRun, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_DeliveryRun_ML = ""
        Try
            With typDeliveryRun
                GetSQL_Update_DeliveryRun_ML = " UPDATE [DeliveryRun_ML] "
                GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & " SET "
                GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                ' Only Code and Description change. The row is found by DeliveryRunID and the
                ' current LanguageID, the same pair IsExist_DeliveryRun_ML checks, so an update
                ' for a language with no row affects nothing.
                GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & " WHERE "
                GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & " [DeliveryRunID] "
                GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & " = "
                GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & .ID
                GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With
        Catch ex As Exception
            GetSQL_Update_DeliveryRun_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_DeliveryRun_ML(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        GetSQL_DeliveryRun_ML = ""
        Try
            GetSQL_DeliveryRun_ML = " SELECT "
            GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & "  [ID] "
            GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & ", [Code] "
            GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & ", [Description] "
            GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & ", [DeliveryRunID] "
            GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & ", [LanguageID] "
            GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & " FROM [DeliveryRun_ML] "
            ' sCondition is appended with no separator, so callers supply their own leading space
            ' and WHERE keyword. An empty string selects every row.
            GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & sCondition
        Catch ex As Exception
            GetSQL_DeliveryRun_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Function Update_DeliveryRun_ML(ByVal typDeliveryRun As cls_DeliveryRun, ByVal typConnection As clsConnectionVars) As Boolean
        Update_DeliveryRun_ML = False
        Try
            Dim sSQL As String = ""
            ' This picks UPDATE or INSERT based on whether a row exists for this run and the
            ' current language. If the existence check fails, it returns False, so an INSERT is
            ' attempted.
            If IsExist_DeliveryRun_ML(typDeliveryRun.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) = True Then
                sSQL = GetSQL_Update_DeliveryRun_ML(typDeliveryRun, typConnection)
            Else
                sSQL = GetSQL_Insert_DeliveryRun_ML(typDeliveryRun, typConnection)
            End If
            ' Success is whatever ExecTransaction reports. On False, the connector's stored
            ' exception goes to the error handler and the function keeps returning False.
            If typConnection.dbcConnector.ExecTransaction(sSQL) = True Then
                Update_DeliveryRun_ML = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Function IsExist_DeliveryRun_ML(ByVal lDeliveryRunID As Long, ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        IsExist_DeliveryRun_ML = False
        Try
            Dim sSQL As String = ""
            Dim dsData As DataSet
            ' For run ID 42 and language 3, the condition becomes " WHERE [DeliveryRunID] = 42 AND
            ' [LanguageID] = 3", appended after the FROM clause.
            sSQL = GetSQL_DeliveryRun_ML(" WHERE [DeliveryRunID] = " & lDeliveryRunID & " AND [LanguageID] = " & iLanguageID, typConnection)
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty has three outcomes here: -1 is reported as an error, 0 is taken to
            ' mean the row exists, and 1 that it does not.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    IsExist_DeliveryRun_ML = False
                Case 0
                    IsExist_DeliveryRun_ML = True
                Case 1
                    IsExist_DeliveryRun_ML = False
            End Select
        Catch ex As Exception
            ' Any exception is reported and the function returns its initial False, the same
            ' result as a missing row.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
