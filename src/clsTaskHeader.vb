''' <summary>
''' Maps rows of the TaskHeader table to cls_TaskHeader objects and back through SQL text run on
''' typConnection.dbcConnector. To read, GetTaskHeader turns an ID into a WHERE clause, and its
''' string overload appends that clause to the SELECT from GetSQL_TaskHeader, fetches a DataSet and
''' hands it to Populate_TaskHeader. To write, InsertTaskHeader and UpdateTaskHeader build a
''' statement with the matching GetSQL_ builder and run it with ExecSQL. InsertTaskHeader can then
''' read back the new identity and save the header's child exceptions through clsTaskException.
''' Failures go to typConnection.chlHandler.Err_Handler instead of being rethrown, so callers get a
''' default object, False or a fallback SQL string.
''' </summary>
Public Class clsTaskHeader
    ''' <summary>
    ''' Copies row lRow (the first row by default) of the first table into a new cls_TaskHeader. If
    ''' the dataset is empty or fails, the object keeps its default values, so the result alone does
    ''' not show which case happened.
    ''' </summary>
    Public Shared Function Populate_TaskHeader(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TaskHeader
        Populate_TaskHeader = New cls_TaskHeader
        Try
            ' DatasetIsEmpty has three outcomes, and the empty case has no branch, so an empty
            ' result leaves the default object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case Is = DBConnector.TrueFalseErrorType.False
                    ' An lRow at or past the row count throws here and ends in the Catch, which
                    ' returns an unfilled object.
                    Dim drwRow As DataRow = dtsDataset.Tables(0).Rows(lRow)
                    With Populate_TaskHeader
                        .ID = drwRow.Item("ID")
                        .TaskTypeID = drwRow.Item("TaskTypeID")
                        .TaskScheduleID = drwRow.Item("TaskScheduleID")
                        ' Only ProcessStart and ProcessEnd are checked for NULL and skipped when
                        ' NULL, which keeps the object's defaults. A NULL in any other non-text
                        ' column assigned below throws and ends in the Catch, leaving the object
                        ' partly filled.
                        If Not IsDBNull(drwRow.Item("ProcessStart")) Then
                            .ProcessStart = drwRow.Item("ProcessStart")
                        End If
                        If Not IsDBNull(drwRow.Item("ProcessEnd")) Then
                            .ProcessEnd = drwRow.Item("ProcessEnd")
                        End If

                        ' ToString turns a NULL FileName or Report into an empty string rather
                        ' than throwing.
                        .FileName = drwRow.Item("FileName").ToString
                        .Processed = drwRow.Item("Processed")
                        .Exceptions = drwRow.Item("Exceptions")
                        .Warnings = drwRow.Item("Warnings")
                        .Report = drwRow.Item("Report").ToString
                        .StatusID = drwRow.Item("StatusID")
                    End With
                ' The connector records its own error, so it is fetched from the connector here
                ' because there is no local exception.
                Case Is = DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function UpdateTaskHeader(ByVal typTaskHeader As cls_TaskHeader, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateTaskHeader = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TaskHeader(typTaskHeader, typConnection)
            UpdateTaskHeader = typConnection.dbcConnector.ExecSQL(sSQL)
            ' A False return from ExecSQL does not throw, so it is reported here using the
            ' connector's last stored exception.
            If Not UpdateTaskHeader Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function InsertTaskHeader(ByVal typTaskHeader As cls_TaskHeader, ByVal typConnection As clsConnectionVars) As Boolean
        InsertTaskHeader = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TaskHeader(typTaskHeader, typConnection)
            InsertTaskHeader = typConnection.dbcConnector.ExecSQL(sSQL)
            ' Child exceptions are saved only after a successful insert and only when the header
            ' has some. With none, typTaskHeader.ID is not updated from the database.
            If InsertTaskHeader AndAlso typTaskHeader.TaskExceptions.Count > 0 Then
                ' The ID comes from the connector's Identity right after the insert, so the header
                ' passed to SaveTaskExceptions carries the new row's ID.
                typTaskHeader.ID = typConnection.dbcConnector.Identity
                ' From here on, the overall result is the result of the child save, so a failed
                ' child save makes the method return False even though the header row exists.
                InsertTaskHeader = clsTaskException.SaveTaskExceptions(typTaskHeader, typConnection)
            End If
            If Not InsertTaskHeader Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' ID is left out of the column list, and its value is read back through Identity after the
    ''' insert. Numeric fields are joined in as they are, while dates and text go through the
    ''' connector's Date2SQL and Str2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TaskHeader(ByVal typTaskHeader As cls_TaskHeader, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_TaskHeader = ""
        Try
            With typTaskHeader
                GetSQL_Insert_TaskHeader = " INSERT INTO [TaskHeader] "
                GetSQL_Insert_TaskHeader += " ( "
                GetSQL_Insert_TaskHeader += "  [TaskTypeID] "
                GetSQL_Insert_TaskHeader += ", [TaskScheduleID] "
                GetSQL_Insert_TaskHeader += ", [ProcessStart] "
                GetSQL_Insert_TaskHeader += ", [ProcessEnd] "
                GetSQL_Insert_TaskHeader += ", [FileName] "
                GetSQL_Insert_TaskHeader += ", [Processed] "
                GetSQL_Insert_TaskHeader += ", [Exceptions] "
                GetSQL_Insert_TaskHeader += ", [Warnings] "
                GetSQL_Insert_TaskHeader += ", [Report] "
                GetSQL_Insert_TaskHeader += ", [StatusID] "
                GetSQL_Insert_TaskHeader += " ) "
                GetSQL_Insert_TaskHeader += " VALUES "
                GetSQL_Insert_TaskHeader += " ( "
                ' Values must stay in the same order as the column list above. For example,
                ' TaskTypeID 3 and TaskScheduleID 7 give "VALUES (  3, 7, ...". Adding a column
                ' means adding to both lists.
                GetSQL_Insert_TaskHeader += "  " & .TaskTypeID
                GetSQL_Insert_TaskHeader += ", " & .TaskScheduleID
                GetSQL_Insert_TaskHeader += ", " & typConnection.dbcConnector.Date2SQL(.ProcessStart)
                GetSQL_Insert_TaskHeader += ", " & typConnection.dbcConnector.Date2SQL(.ProcessEnd)
                GetSQL_Insert_TaskHeader += ", " & typConnection.dbcConnector.Str2SQL(.FileName)
                GetSQL_Insert_TaskHeader += ", " & .Processed
                GetSQL_Insert_TaskHeader += ", " & .Exceptions
                GetSQL_Insert_TaskHeader += ", " & .Warnings
                GetSQL_Insert_TaskHeader += ", " & typConnection.dbcConnector.Str2SQL(.Report)
                GetSQL_Insert_TaskHeader += ", " & .StatusID
                GetSQL_Insert_TaskHeader += " ) "
            End With
        Catch ex As Exception
            ' On failure the builder returns an EXEC of LogCriticalError with this method's name,
            ' and the caller runs that instead of the insert.
            GetSQL_Insert_TaskHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites all ten data columns of the row whose ID matches, not just
    ''' the changed ones.
    ''' </summary>
    Public Shared Function GetSQL_Update_TaskHeader(ByVal typTaskHeader As cls_TaskHeader, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_TaskHeader = ""
        Try
            With typTaskHeader
                ' An empty FileName is reported and the function returns an empty string with no
                ' statement built.
                If .FileName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[FileName] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If
                GetSQL_Update_TaskHeader = " UPDATE [TaskHeader] "
                GetSQL_Update_TaskHeader += " SET "
                GetSQL_Update_TaskHeader += "  [TaskTypeID] = " & .TaskTypeID
                GetSQL_Update_TaskHeader += ", [TaskScheduleID] = " & .TaskScheduleID
                GetSQL_Update_TaskHeader += ", [ProcessStart] = " & typConnection.dbcConnector.Date2SQL(.ProcessStart)
                GetSQL_Update_TaskHeader += ", [ProcessEnd] = " & typConnection.dbcConnector.Date2SQL(.ProcessEnd)
                GetSQL_Update_TaskHeader += ", [FileName] = " & typConnection.dbcConnector.Str2SQL(.FileName)
                GetSQL_Update_TaskHeader += ", [Processed] = " & .Processed
                GetSQL_Update_TaskHeader += ", [Exceptions] = " & .Exceptions
                GetSQL_Update_TaskHeader += ", [Warnings] = " & .Warnings
                GetSQL_Update_TaskHeader += ", [Report] = " & typConnection.dbcConnector.Str2SQL(.Report)
                GetSQL_Update_TaskHeader += ", [StatusID] = " & .StatusID
                GetSQL_Update_TaskHeader += " WHERE "
                GetSQL_Update_TaskHeader += " [ID] "
                GetSQL_Update_TaskHeader += " = "
                ' For ID 42 the text ends with " WHERE  [ID]  = 42". An unset ID would target
                ' whichever row has the type's default value.
                GetSQL_Update_TaskHeader &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_TaskHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the DELETE text for one row by ID. Running it is left to the caller.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskHeader(ByVal typTaskHeader As cls_TaskHeader, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_TaskHeader = ""
        Try
            GetSQL_Delete_TaskHeader = " DELETE [TaskHeader] "
            GetSQL_Delete_TaskHeader += " WHERE "
            GetSQL_Delete_TaskHeader += " [ID] = " & typTaskHeader.ID
        Catch ex As Exception
            GetSQL_Delete_TaskHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must bring its own leading space and
    ''' keyword, for example " WHERE [ID] = 5". The default empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TaskHeader(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_TaskHeader = ""
        Try
            GetSQL_TaskHeader = " SELECT "
            GetSQL_TaskHeader += "  [ID] "
            GetSQL_TaskHeader += ", [TaskTypeID] "
            GetSQL_TaskHeader += ", [TaskScheduleID] "
            GetSQL_TaskHeader += ", [ProcessStart] "
            GetSQL_TaskHeader += ", [ProcessEnd] "
            GetSQL_TaskHeader += ", [FileName] "
            GetSQL_TaskHeader += ", [Processed] "
            GetSQL_TaskHeader += ", [Exceptions] "
            GetSQL_TaskHeader += ", [Warnings] "
            GetSQL_TaskHeader += ", [Report] "
            GetSQL_TaskHeader += ", [StatusID] "
            GetSQL_TaskHeader += " FROM [TaskHeader] "
            GetSQL_TaskHeader += sCondition
        Catch ex As Exception
            GetSQL_TaskHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the string overload below, which VB chooses because the argument is a String.
    ''' </summary>
    Public Shared Function GetTaskHeader(ByVal lTaskHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_TaskHeader
        GetTaskHeader = New cls_TaskHeader
        Try
            GetTaskHeader = GetTaskHeader(" WHERE [ID] = " & lTaskHeaderID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the first returned row is used, since Populate_TaskHeader defaults to row 0. A clause
    ''' that matches several rows yields whichever comes first.
    ''' </summary>
    Public Shared Function GetTaskHeader(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TaskHeader
        GetTaskHeader = New cls_TaskHeader
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TaskHeader(typConnection, sSearchClause)
            GetTaskHeader = Populate_TaskHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
