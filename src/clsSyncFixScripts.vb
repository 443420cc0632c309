Imports CentralHandlerLibrary

''' <summary>
''' Shared helpers for the [SyncFixScripts] table. Methods catch their own exceptions, report
''' them through typConnection.chlHandler and return a fallback value instead of rethrowing.
''' SaveSyncFixScripts has no handler of its own, so anything thrown inside it reaches the
''' caller.
''' </summary>
Public Class clsSyncFixScripts

    ''' <summary>
    ''' Populate class Sync Fix Scripts with the record data from database
    ''' </summary>
    ''' <param name="dtsDataset">Passed in dataset from which to pick data from</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>List(Of cls_SyncFixScripts)</returns>
    Public Shared Function Populate_SyncFixScriptsList(dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_SyncFixScripts)
        ' Builds one instance per row of the first table. DatasetIsEmpty has three outcomes.
        ' An execution error is reported and gives an empty list. True means no rows and also
        ' gives an empty list. False means rows are present and they are read.
        Dim erType As DBConnector.TrueFalseErrorType
        Dim objDataRow As DataRow = Nothing
        Dim typSyncFixScripts As cls_SyncFixScripts = Nothing
        Dim typSyncFixScriptsList As New List(Of cls_SyncFixScripts)

        Try
            erType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If erType = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                        typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf erType = DBConnector.TrueFalseErrorType.True Then
                'do nothing, data set is empty
            ElseIf erType = DBConnector.TrueFalseErrorType.False Then
                ' Add is the last step for each row, so a row that throws during conversion is
                ' never added. The exception ends the loop, and the rows read before it are
                ' still returned.
                For Each objDataRow In dtsDataset.Tables(0).Rows
                    typSyncFixScripts = New cls_SyncFixScripts
                    ' ID, EnteredByID and LastUserID are assigned without a DBNull check. A
                    ' NULL in any of them throws and ends the loop.
                    typSyncFixScripts.ID = objDataRow.Item("ID")
                    ' ToString turns a DBNull text column into an empty string, so Name,
                    ' SQLStatement and Notes never hold DBNull here.
                    typSyncFixScripts.Name = objDataRow.Item("Name").ToString
                    typSyncFixScripts.SQLStatement = objDataRow.Item("SQLStatement").ToString
                    typSyncFixScripts.EnteredByID = objDataRow.Item("EnteredByID")
                    ' A NULL date leaves the property at its initial value rather than
                    ' overwriting it.
                    If Not IsDBNull(objDataRow.Item("DateEntered")) Then
                        typSyncFixScripts.DateEntered = objDataRow.Item("DateEntered")
                    End If
                    If Not IsDBNull(objDataRow.Item("LastUpdated")) Then
                        typSyncFixScripts.LastUpdated = objDataRow.Item("LastUpdated")
                    End If
                    typSyncFixScripts.LastUserID = objDataRow.Item("LastUserID")
                    If Not IsDBNull(objDataRow.Item("LastExecuted")) Then
                        typSyncFixScripts.LastExecuted = objDataRow.Item("LastExecuted")
                    End If
                    typSyncFixScripts.Notes = objDataRow.Item("Notes").ToString
                    typSyncFixScriptsList.Add(typSyncFixScripts)
                Next objDataRow
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typSyncFixScriptsList

    End Function

    ''' <summary>
    ''' Save to database the current state of the instance of the class cls_SyncFixScripts
    ''' </summary>
    ''' <param name="typSyncFixScripts">Class type to save to database</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>True/False</returns>
    Public Shared Function UpdateSyncFixScripts(typSyncFixScripts As cls_SyncFixScripts,
                typConnection As clsConnectionVars) As Boolean
        ' Runs in its own transaction. The statement is committed only if execution succeeded.
        ' A failed execute or commit rolls back and reports the connector's stored error.
        ' Returns True only after a successful commit.
        Dim bEverythingOK As Boolean = False
        Dim sSqlStatement As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()

            sSqlStatement = GetSQL_Update_SyncFixScripts(typSyncFixScripts, typConnection)
            bEverythingOK = typConnection.dbcConnector.ExecTransaction(sSqlStatement)

            If bEverythingOK = True Then
                bEverythingOK = typConnection.dbcConnector.CommitTransaction()
            End If

            If bEverythingOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                        typConnection.dbcConnector.GetErrorException(),
                                                        MsgBoxStyle.Critical)
            End If
        Catch Ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        UpdateSyncFixScripts = bEverythingOK
    End Function

    ''' <summary>
    ''' Insert a new record in the database for the class cls_SyncFixScripts based on the current state of class memeber
    ''' </summary>
    ''' <param name="typSyncFixScripts">Instance of the class type to be sent</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>True/False</returns>
    Public Shared Function InsertSyncFixScripts(typSyncFixScripts As cls_SyncFixScripts,
                typConnection As clsConnectionVars) As Boolean
        ' Same transaction steps as UpdateSyncFixScripts. After a failure the connector's
        ' stored error is reported and then cleared.
        Dim bEverythingOK As Boolean = False
        Dim sSqlStatement As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()

            sSqlStatement = GetSQL_Insert_SyncFixScripts(typSyncFixScripts, typConnection)
            bEverythingOK = typConnection.dbcConnector.ExecTransaction(sSqlStatement)

            If bEverythingOK = True Then
                bEverythingOK = typConnection.dbcConnector.CommitTransaction()
            End If

            If bEverythingOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                        typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch Ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        InsertSyncFixScripts = bEverythingOK
    End Function

    ''' <summary>
    ''' Save to database the current state of the instance of the class cls_SyncFixScripts (Transaction initiated outside the function)
    ''' </summary>
    ''' <param name="typSyncFixScripts">Class type to save to database</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>True/False</returns>
    Public Shared Function SaveSyncFixScripts(typSyncFixScripts As cls_SyncFixScripts,
                typConnection As clsConnectionVars) As Boolean
        ' Chooses insert or update by looking the ID up. The lookup returns a new, unfilled
        ' instance when no row matches, and an ID of 0 on the result selects insert. Each
        ' branch opens and commits its own transaction.
        Dim bCheck As Boolean = False
        Dim typCheck As cls_SyncFixScripts = Nothing

        typCheck = GetSyncFixScripts(typSyncFixScripts.ID, typConnection)
        ' The insert does not write ID, so the ID carried by typSyncFixScripts is not stored
        ' when this branch runs.
        If typCheck.ID = 0 Then
            bCheck = InsertSyncFixScripts(typSyncFixScripts, typConnection)
        Else
            bCheck = UpdateSyncFixScripts(typSyncFixScripts, typConnection)
        End If

        SaveSyncFixScripts = bCheck
    End Function

    ''' <summary>
    ''' Returns the SQL string for the INSERT database object statement for cls_SyncFixScripts based on the current state of the instance of class cls_SyncFixScripts
    ''' </summary>
    ''' <param name="typSyncFixScripts">Instance of cls_SyncFixScripts state values to be used for generating the SQL statement</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>String</returns>
    Public Shared Function GetSQL_Insert_SyncFixScripts(typSyncFixScripts As cls_SyncFixScripts,
                typConnection As clsConnectionVars) As String
        ' Builds the INSERT text only and executes nothing. In VB, comparing Nothing to "" is
        ' True, so a missing SQLStatement is rejected the same as an empty one. In that case
        ' an empty string is returned.
        Dim sSQL As String = ""

        Try
            With typSyncFixScripts
                If .SQLStatement = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                            "[SQLStatement] cannot be empty.", MsgBoxStyle.Critical)
                    GetSQL_Insert_SyncFixScripts = sSQL
                    Exit Function
                End If

                ' ID is not in the column list, so the instance's ID is never written on
                ' insert.
                sSQL = " INSERT INTO [SyncFixScripts] "
                sSQL += " ( "
                sSQL += "  [Name] "
                sSQL += ", [SQLStatement] "
                sSQL += ", [EnteredByID] "
                sSQL += ", [DateEntered] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [LastUserID] "
                sSQL += ", [LastExecuted] "
                sSQL += ", [Notes] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' Text goes through Str2SQL and dates through Date2SQL. The ID fields are
                ' concatenated as their numeric text, so EnteredByID 12 becomes ", 12".
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.SQLStatement)
                sSQL += ", " & .EnteredByID
                ' DateEntered and LastUpdated take the server clock from getdate(). The
                ' instance's values for them are not used.
                sSQL += ", getdate() " 'DateEntered
                sSQL += ", getdate() " 'LastUpdated
                sSQL += ", " & .LastUserID
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.LastExecuted)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += " ) "
            End With
        Catch Ex As Exception
            ' On an exception the returned text is an EXEC of LogCriticalError with this
            ' method's name. A caller that executes it runs that procedure instead of the
            ' insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Insert_SyncFixScripts = sSQL
    End Function

    ''' <summary>
    ''' Returns the SQL string for the UPDATE database object statement for cls_SyncFixScripts based on the current state of the instance of class cls_SyncFixScripts
    ''' </summary>
    ''' <param name="typSyncFixScripts">Instance of cls_SyncFixScripts state values to be used for generating the SQL statement</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>String</returns>
    Public Shared Function GetSQL_Update_SyncFixScripts(typSyncFixScripts As cls_SyncFixScripts,
                typConnection As clsConnectionVars) As String
        ' Same empty-SQLStatement rule as the insert: the problem is reported and an empty
        ' string is returned.
        Dim sSQL As String = ""

        Try
            With typSyncFixScripts
                If .SQLStatement = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                            "[SQLStatement] cannot be empty.", MsgBoxStyle.Critical)
                    GetSQL_Update_SyncFixScripts = sSQL
                    Exit Function
                End If

                sSQL = " UPDATE [SyncFixScripts] "
                sSQL += " SET "
                sSQL += " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", [SQLStatement] = " & typConnection.dbcConnector.Str2SQL(.SQLStatement)
                sSQL += ", [EnteredByID] = " & .EnteredByID
                ' Unlike the insert, DateEntered is written from the instance. Pass an
                ' instance loaded from the table, or the stored entry date is replaced by
                ' whatever the instance holds.
                sSQL += ", [DateEntered] = " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                ' LastUpdated always takes the server time, whatever the instance holds.
                sSQL += ", [LastUpdated] = getdate() "
                sSQL += ", [LastUserID] = " & .LastUserID
                sSQL += ", [LastExecuted] = " & typConnection.dbcConnector.Date2SQL(.LastExecuted)
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' Only the row whose ID equals the instance's ID is changed. ID 42 ends the
                ' text with " WHERE  [ID]  = 42".
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Update_SyncFixScripts = sSQL
    End Function

    ''' <summary>
    ''' Returns the SQL string for the DELETE database object statement for cls_SyncFixScripts based on the provided value
    ''' </summary>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>String</returns>
    Public Shared Function GetSQL_Delete_SyncFixScripts(typSyncFixScripts As cls_SyncFixScripts,
                typConnection As clsConnectionVars) As String
        ' Only builds the DELETE text for the instance's ID, and the caller executes it. T-SQL
        ' accepts DELETE without FROM.
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [SyncFixScripts] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typSyncFixScripts.ID
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Delete_SyncFixScripts = sSQL
    End Function

    ''' <summary>
    ''' Return the SQL command string for the base Select for cls_SyncFixScripts based on the provided parameters
    ''' </summary>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <param name="sCondition">The criteria by which to apply ordering and filter to the database selection command</param>
    ''' <returns>String</returns>
    Public Shared Function GetSQL_SyncFixScripts(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        ' sCondition is appended unchanged after the FROM clause. It must begin with a space
        ' and its own keyword, e.g. " WHERE [ID] = 5" or " ORDER BY [Name]". With the default
        ' "" every row is selected. The column names here must match those read in
        ' Populate_SyncFixScriptsList.
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [Name] "
            sSQL += ", [SQLStatement] "
            sSQL += ", [EnteredByID] "
            sSQL += ", [DateEntered] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [LastUserID] "
            sSQL += ", [LastExecuted] "
            sSQL += ", [Notes] "
            sSQL += " FROM [SyncFixScripts] "
            sSQL += sCondition
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_SyncFixScripts = sSQL
    End Function

    ''' <summary>
    ''' Return an instance of the class SyncFixScripts based on the provided value
    ''' </summary>
    ''' <param name="lSyncFixScriptsID">Key2 ID value used to extract the data</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>cls_SyncFixScripts</returns>
    Public Shared Function GetSyncFixScripts(lSyncFixScriptsID As Long, typConnection As clsConnectionVars) As cls_SyncFixScripts
        ' The concatenation produces a String, so this calls the String overload below. ID 5
        ' becomes the clause " WHERE [ID] = 5".
        Dim typSyncFixScripts As New cls_SyncFixScripts

        Try
            typSyncFixScripts = GetSyncFixScripts(" WHERE [ID] = " & lSyncFixScriptsID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSyncFixScripts = typSyncFixScripts
    End Function

    ''' <summary>
    ''' Return an instance of the class SyncFixScripts based on the provided value
    ''' </summary>
    ''' <param name="sSearchClause">A text string used to form the expression used to filter data</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>cls_SyncFixScripts</returns>
    Public Shared Function GetSyncFixScripts(sSearchClause As String, typConnection As clsConnectionVars) As cls_SyncFixScripts
        ' Returns only the first row of the result. With no match a new, unfilled instance is
        ' returned. If an exception is caught, no value is assigned and the function returns
        ' Nothing.
        Dim typSyncFixScriptsList As List(Of cls_SyncFixScripts)
        Dim sSQL As String

        Try
            sSQL = GetSQL_SyncFixScripts(typConnection, sSearchClause)
            typSyncFixScriptsList = Populate_SyncFixScriptsList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If typSyncFixScriptsList.Count > 0 Then
                GetSyncFixScripts = typSyncFixScriptsList(0)
                Exit Function
            End If
            GetSyncFixScripts = New cls_SyncFixScripts
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Return a list of SyncFixScripts based on the provided value
    ''' </summary>
    ''' <param name="sSearchClause">A text string used to form the expression used to filter data</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <returns>List of cls_SyncFixScripts</returns>
    Public Shared Function GetSyncFixScriptsList(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_SyncFixScripts)
        ' Returns an empty list when the query returns no rows or fails.
        Dim typSyncFixScriptsList As New List(Of cls_SyncFixScripts)
        Dim sSQL As String

        Try
            sSQL = GetSQL_SyncFixScripts(typConnection, sSearchClause)
            typSyncFixScriptsList = Populate_SyncFixScriptsList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSyncFixScriptsList = typSyncFixScriptsList
    End Function

    ''' <summary>
    ''' Return the test whether an instance of the class SyncFixScripts for the specified Code (and different ID value) is present in database
    ''' </summary>
    ''' <param name="sCode">Code to check in the database against existing records</param>
    ''' <param name="typConnection">Class that contains the Connection type which can be reused for the ConnectionString</param>
    ''' <param name="lExceptID">Key2 Unique ID for the records to be excluded from the testing for existance (used for save existing record)</param>
    ''' <returns>Boolean value (True/False)</returns>
    Public Shared Function IsExist_SyncFixScripts(sCode As String, typConnection As clsConnectionVars,
                                                  Optional lExceptID As Long = 0) As Boolean
        ' Looks for another row with the same [Name], matched against sCode. Pass the saved
        ' record's own ID as lExceptID so that row does not count as a duplicate, e.g. 7 when
        ' renaming record 7. With the default 0, only a row with ID 0 is skipped.
        Dim bReturnValue As Boolean = False
        Dim sSQL As String
        Dim erErrorType As DBConnector.TrueFalseErrorType
        Dim dsDataset As DataSet

        Try
            sSQL = GetSQL_SyncFixScripts(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) &
                    " AND [ID] <> " & lExceptID)
            dsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            erErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
            ' An execution error also yields False, the same answer as no matching name, after
            ' it has been reported.
            If erErrorType = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                        typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                IsExist_SyncFixScripts = False
                Exit Function
            ElseIf erErrorType = DBConnector.TrueFalseErrorType.False Then
                'data exists
                IsExist_SyncFixScripts = True
                Exit Function
            ElseIf erErrorType = DBConnector.TrueFalseErrorType.True Then
                'does not exist
                IsExist_SyncFixScripts = False
                Exit Function
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        IsExist_SyncFixScripts = bReturnValue
    End Function

End Class
