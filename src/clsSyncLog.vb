Imports CentralHandlerLibrary

''' <summary>
''' Shared helpers for the [SyncLog] table, which records the outcome of each synchronisation run
''' for a sync configuration. Errors are reported through typConnection.chlHandler rather than
''' thrown.
''' </summary>
Public Class clsSyncLog

    ''' <summary>
    ''' Populate class Sync Log with the record data from database
    ''' </summary>
    ''' <param name="dtsDataset">Passed in dataset from which to pick data from</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>List(Of cls_SyncLog)</returns>
    Public Shared Function Populate_SyncLogList(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As List(Of cls_SyncLog)
        ' Same three-way DatasetIsEmpty handling as the fix-scripts loader: an execution error or
        ' an empty set gives an empty list.
        Dim erType As DBConnector.TrueFalseErrorType
        Dim objDataRow As DataRow = Nothing
        Dim typSyncLog As cls_SyncLog = Nothing
        Dim typSyncLogList As New List(Of cls_SyncLog)

        Try
            erType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If erType = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                        typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf erType = DBConnector.TrueFalseErrorType.True Then
                'do nothing, data set is empty
            ElseIf erType = DBConnector.TrueFalseErrorType.False Then
                ' Result and RecordsUpdated are read without a DBNull check. A NULL sends control
                ' to the catch, and the rows already added are returned.
                For Each objDataRow In dtsDataset.Tables(0).Rows
                    typSyncLog = New cls_SyncLog
                    typSyncLog.ID = objDataRow.Item("ID")
                    typSyncLog.SyncConfigID = objDataRow.Item("SyncConfigID")
                    ' A NULL SyncDateTime leaves the property at its initial value.
                    If Not IsDBNull(objDataRow.Item("SyncDateTime")) Then
                        typSyncLog.SyncDateTime = objDataRow.Item("SyncDateTime")
                    End If
                    typSyncLog.Result = objDataRow.Item("Result")
                    typSyncLog.RecordsUpdated = objDataRow.Item("RecordsUpdated")

                    typSyncLogList.Add(typSyncLog)
                Next objDataRow
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typSyncLogList

    End Function

    ''' <summary>
    ''' Insert a new record in the database for the class cls_SyncLog based on the current state of class memeber
    ''' </summary>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <param name="syncConfig">The selected SyncConfig being processed</param>
    ''' <param name="message">The message to be logged</param>
    ''' <returns>True/False</returns>
    Public Shared Function InsertSyncLog(typConnection As clsConnectionVars,
                                         syncConfig As cls_SyncConfig,
                                         message As String) As Boolean
        ' Runs the log insert in its own transaction. The commit happens only after a successful
        ' execute. Otherwise it rolls back, reports and clears the connector's stored error.
        ' Returns True only after a successful commit.
        Dim bEverythingOK As Boolean = False
        Dim sSqlStatement As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()

            sSqlStatement = GetSQL_Insert_SyncLog(typConnection, syncConfig, message)
            bEverythingOK = typConnection.dbcConnector.ExecTransaction(sSqlStatement)

            If bEverythingOK = True Then
                bEverythingOK = typConnection.dbcConnector.CommitTransaction()
            End If

            If bEverythingOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                        typConnection.dbcConnector.GetErrorException(),
                                                        MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch Ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        InsertSyncLog = bEverythingOK
    End Function

    ''' <summary>
    ''' Returns the SQL string for the INSERT database object statement for cls_SyncLog based on the current state of the instance of class cls_SyncLog
    ''' </summary>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <param name="syncConfig">The selected Sync Config for which a log is being obtained</param>
    ''' <param name="message">The log message</param>
    ''' <returns>String</returns>
    Public Shared Function GetSQL_Insert_SyncLog(typConnection As clsConnectionVars,
                                                  syncConfig As cls_SyncConfig,
                                                  message As String) As String
        ' The row takes its values from syncConfig at call time, so set SyncStatus and
        ' RecordsUpdated before logging.
        Dim sSQL As String = ""

        Try
            sSQL = " INSERT INTO [SyncLog] "
            sSQL += " ( "
            sSQL += "  [SyncConfigID] "
            sSQL += ", [SyncDateTime] "
            sSQL += ", [Result] "
            sSQL += ", [RecordsUpdated] "
            sSQL += ", [Message] "
            sSQL += " ) "
            sSQL += " VALUES "
            sSQL += " ( "
            sSQL += " " & syncConfig.ID
            ' SyncDateTime comes from the server clock, not from the caller.
            sSQL += ", GETDATE()"
            ' The status is stored as its integer value in [Result].
            sSQL += ", " & CInt(syncConfig.SyncStatus)
            sSQL += ", " & syncConfig.RecordsUpdated
            ' The message is cut to its first 500 characters, so a 620-character message keeps
            ' characters 1 to 500.
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(Left(message, 500))
            sSQL += " ) "
        Catch Ex As Exception
            ' On an exception the returned text is an EXEC of LogCriticalError with this method's
            ' name.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Insert_SyncLog = sSQL
    End Function

    ''' <summary>
    ''' Returns the SQL string for the DELETE database object statement for cls_SyncLog based on the provided value
    ''' </summary>
    ''' <param name="typSyncLog">Instance of the class for which the SQL command is generated</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>String</returns>
    Public Shared Function GetSQL_Delete_SyncLog(typSyncLog As cls_SyncLog,
                    typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' Only builds the DELETE text for the instance's ID, and the caller executes it.
            sSQL = " DELETE [SyncLog] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typSyncLog.ID
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Delete_SyncLog = sSQL
    End Function

    ''' <summary>
    ''' Return the SQL command string for the base Select for cls_SyncLog based on the provided parameters
    ''' </summary>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <param name="sCondition">The criteria by which to apply ordering and filter to the database selection command</param>
    ''' <returns>String</returns>
    Public Shared Function GetSQL_SyncLog(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        ' sCondition is appended unchanged after FROM, so it must start with a space and its own
        ' keyword. An example is " WHERE [SyncConfigID] = 3 ORDER BY [SyncDateTime] DESC". With
        ' the default "" every row is selected.
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [SyncConfigID] "
            sSQL += ", [SyncDateTime] "
            sSQL += ", [Result] "
            sSQL += ", [Message] "
            sSQL += ", [RecordsUpdated] "
            sSQL += ", [LastSyncDateTime] "
            sSQL += " FROM [SyncLog] "
            sSQL += sCondition
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_SyncLog = sSQL
    End Function

    ''' <summary>
    ''' Return an instance of the class SyncLog based on the provided value
    ''' </summary>
    ''' <param name="lSyncLogID">Key2 ID value used to extract the data</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>cls_SyncLog</returns>
    Public Shared Function GetSyncLog(lSyncLogID As Long, typConnection As clsConnectionVars) As cls_SyncLog
        ' The Long argument becomes the clause " WHERE [ID] = n", which calls the String overload
        ' below.
        Dim typSyncLog As New cls_SyncLog

        Try
            typSyncLog = GetSyncLog(" WHERE [ID] = " & lSyncLogID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSyncLog = typSyncLog
    End Function

    ''' <summary>
    ''' Return an instance of the class SyncLog based on the provided value
    ''' </summary>
    ''' <param name="sSearchClause">A text string used to form the expression used to filter data</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>cls_SyncLog</returns>
    Public Shared Function GetSyncLog(sSearchClause As String, typConnection As clsConnectionVars) As cls_SyncLog
        ' Returns only the first row. With no match a new, unfilled instance is returned, and
        ' Nothing when an exception is caught.
        Dim typSyncLogList As New List(Of cls_SyncLog)
        Dim sSQL As String

        Try
            sSQL = GetSQL_SyncLog(typConnection, sSearchClause)
            typSyncLogList = Populate_SyncLogList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If typSyncLogList.Count > 0 Then
                GetSyncLog = typSyncLogList(0)
                Exit Function
            End If
            GetSyncLog = New cls_SyncLog
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Return the list of Sync Log records
    ''' </summary>
    ''' <param name="sSearchClause">Search clause</param>
    ''' <param name="typConnection">Connection class</param>
    Public Shared Function GetSyncLogList(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_SyncLog)
        ' Returns an empty list when the query returns no rows or fails.
        Dim typSyncLogList As New List(Of cls_SyncLog)
        Dim sSQL As String

        Try
            sSQL = GetSQL_SyncLog(typConnection, sSearchClause)
            typSyncLogList = Populate_SyncLogList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSyncLogList = typSyncLogList
    End Function

End Class
