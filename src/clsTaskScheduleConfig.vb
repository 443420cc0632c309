''' <summary>
''' Reads and writes task schedule configuration rows as cls_TaskScheduleConfig objects, joining
''' each row to its Param description, and builds the SQL text for every read, insert, update and
''' delete. Reads go GetSQL_TaskScheduleConfig, then dbcConnector.GetDataSet, then
''' Populate_TaskScheduleConfig for each row; writes build text with a GetSQL_ builder and run it
''' through ExecSQL or ExecTransaction. SaveTaskScheduleConfig replaces a schedule's or a template's
''' whole set in one batch, owning the transaction unless the caller already opened one.
''' Populate_Config and MergeOrAdd fold grid rows into a list that holds each config key once.
''' Failures go to typConnection.chlHandler, and the methods then return a blank object, False or an
''' empty or partial list rather than throwing.
''' </summary>
Public Class clsTaskScheduleConfig
    ''' <summary>
    ''' Maps row lRow of the first table to a new object, but only when DatasetIsEmpty reports
    ''' False. True yields a blank object with no report, and Error reports the connector's
    ''' exception. The key comes from ConfigCode when that column exists, otherwise from ConfigKey,
    ''' so both this class's SELECT (which aliases Code as ConfigKey) and other queries fit.
    ''' ConfigDesc is read unconditionally, so the column must exist. An lRow past the end raises,
    ''' is caught, and returns a blank object.
    ''' </summary>
    Public Shared Function Populate_TaskScheduleConfig(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TaskScheduleConfig
        Dim typTaskScheduleConfig As New cls_TaskScheduleConfig
        Dim enIsEmpty As DBConnector.TrueFalseErrorType

        Try

            enIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If enIsEmpty <> DBConnector.TrueFalseErrorType.Error Then

                If enIsEmpty = DBConnector.TrueFalseErrorType.False Then

                    ' If an Item lookup raises partway through, the fields already assigned stay
                    ' set on the returned object.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTaskScheduleConfig.ID = .Item("ID")
                        typTaskScheduleConfig.TaskScheduleID = .Item("TaskScheduleID")
                        typTaskScheduleConfig.TaskID = .Item("TaskID")
                        typTaskScheduleConfig.TaskConfigID = .Item("TaskConfigID")
                        ' ToString turns a database null into an empty string, which
                        ' Populate_Config relies on to drop unset values.
                        typTaskScheduleConfig.ConfigValue = .Item("ConfigValue").ToString
                        typTaskScheduleConfig.Template = .Item("Template")

                        If dtsDataset.Tables(0).Columns.Contains("ConfigCode") Then
                            typTaskScheduleConfig._ConfigKey = .Item("ConfigCode")
                        ElseIf dtsDataset.Tables(0).Columns.Contains("ConfigKey") Then
                            typTaskScheduleConfig._ConfigKey = .Item("ConfigKey")
                        End If

                        typTaskScheduleConfig._ConfigDesc = .Item("ConfigDesc")

                        ' Active is left unset when the query has no Active column.
                        If dtsDataset.Tables(0).Columns.Contains("Active") Then
                            typTaskScheduleConfig._Active = .Item("Active")
                        End If

                    End With


                End If

            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTaskScheduleConfig
    End Function
    ''' <summary>
    ''' Builds the UPDATE for the object's ID and runs it on its own. A False result reports the
    ''' connector's last exception. If the builder failed, the text it returns, a LogCriticalError
    ''' call, is what gets executed.
    ''' </summary>
    Public Shared Function UpdateTaskScheduleConfig(ByVal typTaskScheduleConfig As cls_TaskScheduleConfig, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String
        Try

            sSQL = ""

            sSQL = GetSQL_Update_TaskScheduleConfig(typTaskScheduleConfig, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Same flow as the update, running one INSERT for the object.
    ''' </summary>
    Public Shared Function InsertTaskScheduleConfig(ByVal typTaskScheduleConfig As cls_TaskScheduleConfig, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String
        Try

            sSQL = ""

            sSQL = GetSQL_Insert_TaskScheduleConfig(typTaskScheduleConfig, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Replaces stored config lines and returns True on success. With lTaskScheduleID = 0 it
    ''' deletes the template rows of the first item's TaskID; otherwise it deletes every row of that
    ''' schedule. It then appends one INSERT for each line whose TaskConfigID is above zero. For
    ''' example, schedule 0 with three items for task 7 gives one delete of task 7's template rows
    ''' plus three inserts, sent as one batch.
    ''' </summary>
    Public Shared Function SaveTaskScheduleConfig(TaskScheduleConfig As List(Of cls_TaskScheduleConfig), ByVal lTaskScheduleID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bWithInTxn As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String
        Try
            sSQL = ""
            ' When bWithInTxn is True the caller owns the transaction, so nothing here begins,
            ' commits or rolls back. A False result is then only returned, not reported.
            If Not bWithInTxn Then typConnection.dbcConnector.BeginTransaction()

            If TaskScheduleConfig Is Nothing Then
                TaskScheduleConfig = New List(Of cls_TaskScheduleConfig)
            End If

            ' The template branch assumes every item shares the first item's TaskID, because only
            ' that task's rows are deleted.
            If lTaskScheduleID = 0 Then
                'creating a template. Don't create complete list of params only add new
                If TaskScheduleConfig.Count > 0 Then
                    sSQL = GetSQL_Delete_TaskScheduleConfig_Task(TaskScheduleConfig(0).TaskID, typConnection)
                End If
            Else
                sSQL = GetSQL_Delete_TaskScheduleConfig_Schedule(lTaskScheduleID, typConnection)
            End If

            For Each typTaskScheduleConfigLine In TaskScheduleConfig

                If typTaskScheduleConfigLine.TaskConfigID > 0 Then
                    ' This overwrites TaskScheduleID on the caller's own objects, so after the
                    ' call they carry the saved schedule ID.
                    typTaskScheduleConfigLine.TaskScheduleID = lTaskScheduleID
                    ' Each generated statement begins with a space, so simple concatenation keeps
                    ' the statements separated in the batch.
                    sSQL += GetSQL_Insert_TaskScheduleConfig(typTaskScheduleConfigLine, typConnection)
                End If


            Next

            ' An empty list under schedule 0 produces no SQL and counts as success without
            ' touching the database. A transaction begun here is still committed.
            If sSQL = "" Then
                bResult = True
            Else
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' The commit runs only after the batch succeeded. A failed batch or a failed commit
            ' both lead to the rollback and the error report.
            If Not bWithInTxn Then
                ' Commit Transaction
                If bResult = True Then
                    bResult = typConnection.dbcConnector.CommitTransaction()
                End If

                If bResult = False Then
                    'Error once within the transaction, so rollback the lot
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            ' An exception inside a transaction this method opened rolls it back before reporting.
            If Not bWithInTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Builds the INSERT by concatenation. Only ConfigValue goes through the connector's Str2SQL;
    ''' the numeric fields and Template are appended in their plain string form, and a VB enum
    ''' appended with &amp; gives its numeric value. On failure it returns a call to
    ''' LogCriticalError naming this method instead of partial text.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TaskScheduleConfig(ByVal typTaskScheduleConfig As cls_TaskScheduleConfig, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typTaskScheduleConfig
                sSQL = " INSERT INTO [TaskScheduleConfig] "
                sSQL += " ( "
                sSQL += "  [TaskScheduleID] "
                sSQL += ", [TaskID] "
                sSQL += ", [TaskConfigID] "
                sSQL += ", [ConfigValue] "
                sSQL += ", [Template] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .TaskScheduleID
                sSQL += ", " & .TaskID
                sSQL += ", " & .TaskConfigID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ConfigValue)
                sSQL += ", " & .Template
                sSQL += " ) "

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds an UPDATE that rewrites every column, TaskScheduleID included, for the single row
    ''' whose ID matches the object. An ID of 0 matches no row unless a row has that ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_TaskScheduleConfig(ByVal typTaskScheduleConfig As cls_TaskScheduleConfig, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typTaskScheduleConfig
                sSQL = " UPDATE [TaskScheduleConfig] "
                sSQL += " SET "
                sSQL += "  [TaskScheduleID] = " & .TaskScheduleID
                sSQL += ", [TaskID] = " & .TaskID
                sSQL += ", [TaskConfigID] = " & .TaskConfigID
                sSQL += ", [ConfigValue] = " & typConnection.dbcConnector.Str2SQL(.ConfigValue)
                sSQL += ", [Template] = " & .Template
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a delete of one row by its ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskScheduleConfig(ByVal typTaskScheduleConfig As cls_TaskScheduleConfig, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TaskScheduleConfig] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typTaskScheduleConfig.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Builds a delete of every row in a schedule, whether or not it is marked as a template.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskScheduleConfig_Schedule(ByVal lTaskScheduleID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TaskScheduleConfig] "

            sSQL += " WHERE [TaskScheduleID] = " & lTaskScheduleID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Builds a delete limited to a task's template rows that belong to no schedule, so
    ''' schedule-specific rows for the same task survive a template save.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskScheduleConfig_Task(ByVal lTaskID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TaskScheduleConfig] "

            sSQL += " WHERE [TaskID] = " & lTaskID
            sSQL += " AND   [TaskScheduleID] = 0 "
            sSQL += " AND   [Template] = " & DBConnector.YesNoType.Yes

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' The inner SELECT is wrapped in a derived table named TaskScheduleConfig so that sCondition
    ''' can filter on the computed names ConfigKey, ConfigDesc, SortOrder and Active. sCondition is
    ''' appended raw, so it must be empty or begin with WHERE. SortOrder is selected but nothing
    ''' here orders by it.
    ''' </summary>
    Public Shared Function GetSQL_TaskScheduleConfig(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT  * FROM ("

            sSQL += " SELECT "
            sSQL += "  TSC.[ID] "
            sSQL += ", TSC.[TaskScheduleID] "
            sSQL += ", TSC.[TaskID] "
            sSQL += ", TSC.[TaskConfigID] "
            sSQL += ", ISNULL(CONFIG.[Code],'') AS ConfigKey "
            sSQL += ", ISNULL(CONFIG.[Description],'') AS ConfigDesc "
            sSQL += ", ISNULL(CONFIG.[NumField2],0) AS SortOrder "
            sSQL += ", TSC.[ConfigValue] "
            sSQL += ", TSC.[Template] "
            ' Active is not wrapped in ISNULL, so a line with no matching Param row has a null
            ' Active and fails any "Active = Yes" filter.
            sSQL += ", CONFIG.Active "

            sSQL += " FROM [TaskScheduleConfig] TSC "

            ' The LEFT JOIN keeps config lines whose TaskConfigID has no Param row of type
            ' TASKSCHEDULECONFIG; their key and description come back as empty strings and their
            ' SortOrder as 0.
            sSQL += " LEFT JOIN [Param] CONFIG ON CONFIG.ID = TSC.TaskConfigID AND CONFIG.Param = '" & "TASKSCHEDULECONFIG" & "' "

            sSQL += " ) AS TaskScheduleConfig "

            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Fetches one line by primary ID through the search overload below.
    ''' </summary>
    Public Shared Function GetTaskScheduleConfig(ByVal lTaskScheduleConfigID As Long, ByVal typConnection As clsConnectionVars) As cls_TaskScheduleConfig
        Dim typResult As New cls_TaskScheduleConfig

        Try

            typResult = GetTaskScheduleConfig(" WHERE [ID] = " & lTaskScheduleConfigID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typResult
    End Function
    ''' <summary>
    ''' Only the first returned row is mapped, because lRow defaults to 0. No match gives a blank
    ''' object.
    ''' </summary>
    Public Shared Function GetTaskScheduleConfig(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TaskScheduleConfig
        Dim typResult As New cls_TaskScheduleConfig
        Dim sSQL As String

        Try
            sSQL = ""
            sSQL = GetSQL_TaskScheduleConfig(typConnection, sSearchClause)

            typResult = Populate_TaskScheduleConfig(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    ''' <summary>
    ''' Returns every line of a schedule, inactive ones included, as a view for a grid. It returns
    ''' an empty DataView when the query reports an error.
    ''' </summary>
    Public Shared Function GetTaskScheduleConfig_DataView(ByVal lTaskScheduleID As Long, ByVal typConnection As clsConnectionVars) As DataView
        Dim dtvResult As New DataView
        Dim sSQL As String
        Dim dtsDataset As DataSet

        Try
            sSQL = ""
            sSQL = GetSQL_TaskScheduleConfig(typConnection, " WHERE TaskScheduleID = " & lTaskScheduleID)

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.Error Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else

                ' SetDefault is applied to the whole dataset before the view is built, so the view
                ' sees the adjusted values.
                Mod_GlobalVariables.gcmlFunction.SetDefault(dtsDataset, "")
                dtvResult = New DataView(dtsDataset.Tables(0))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvResult
    End Function


    ''' <summary>
    ''' Return list of active config details. Optionally also brings through general config that has 0 as TaskScheduleID and TaskID
    ''' </summary>
    ''' <param name="lTaskScheduleID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTaskScheduleConfig_Lines(ByVal lTaskScheduleID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bIncludeGeneral As Boolean = False) As List(Of cls_TaskScheduleConfig)
        ' The caller gets the rows mapped before any exception, so a failure partway returns a
        ' partial list.
        Dim lstConfigs As New List(Of cls_TaskScheduleConfig)
        Dim sSQL As String = ""
        Dim sSearchClause As String = ""
        Dim dtsDataset As DataSet
        Dim typTaskScheduleConfig As cls_TaskScheduleConfig

        Try
            sSQL = ""

            ' With ID 5 and bIncludeGeneral the clause reads WHERE ( TaskScheduleID = 5 OR
            ' (TaskScheduleID = 0 AND TaskID = 0 AND Template = 1) ) AND Active = Yes. The outer
            ' parentheses make the Active filter apply to both branches.
            sSearchClause = " WHERE ( TaskScheduleID = " & lTaskScheduleID

            If bIncludeGeneral Then
                sSearchClause &= " OR (TaskScheduleID = 0 AND TaskID = 0 AND Template = 1) "
            End If

            sSearchClause &= " ) AND Active = " & DBConnector.YesNoType.Yes

            sSQL = GetSQL_TaskScheduleConfig(typConnection, sSearchClause)


            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            For iCount As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                typTaskScheduleConfig = Populate_TaskScheduleConfig(dtsDataset, typConnection, iCount)

                lstConfigs.Add(typTaskScheduleConfig)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstConfigs
    End Function

    ''' <summary>
    ''' Return list of config details. Populated from a grid
    ''' </summary>
    ''' <param name="dtvDataview"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Populate_Config(ByVal dtvDataview As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lTaskScheduleID As Long = 0, Optional ByVal ynTemplate As DBConnector.YesNoType = DBConnector.YesNoType.No) As List(Of cls_TaskScheduleConfig)
        ' Rows with an empty ConfigValue are dropped. Template is always set to ynTemplate, and
        ' TaskScheduleID is replaced only when lTaskScheduleID is above zero. Duplicate keys
        ' collapse through MergeOrAdd, so a later row's value and Active win.
        Dim lstConfigs As New List(Of cls_TaskScheduleConfig)

        Try


            Dim lstParams As New List(Of cls_TaskScheduleConfig)
            Dim typTaskScheduleConfig As cls_TaskScheduleConfig
            With dtvDataview

                ' A view with no table skips straight to the return with an empty list.
                If IsNothing(.Table) Then GoTo Exit_Function

                ' AcceptChanges removes rows marked deleted in the grid. Without it, reading those
                ' rows by index would raise.
                .Table.AcceptChanges()
                For X As Integer = 0 To .Table.Rows.Count - 1
                    ' Rows come from the first table of the view's DataSet, not through the view,
                    ' so the view's filter and sort are ignored and the view's table must be that
                    ' first table.
                    typTaskScheduleConfig = Populate_TaskScheduleConfig(.Table.DataSet, typConnection, X)

                    With typTaskScheduleConfig
                        If .ConfigValue <> "" Then

                            If lTaskScheduleID > 0 Then
                                .TaskScheduleID = lTaskScheduleID
                            End If
                            .Template = ynTemplate
                            MergeOrAdd(lstParams, typTaskScheduleConfig, typConnection)


                        End If
                    End With
                Next
            End With

            ' The result is assigned only after the whole loop, so an exception in any row returns
            ' an empty list rather than a partial one.
            lstConfigs = lstParams

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

Exit_Function:
        Return lstConfigs
    End Function
    ''' <summary>
    ''' Keys match case-insensitively and ignoring surrounding spaces. Every matching line takes the
    ''' new ConfigValue and _Active, while its other fields stay as they were. The new object is
    ''' added only when nothing matched. For example, a list holding "Timeout"=30 merged with "
    ''' TIMEOUT"=60 ends with one line valued 60. The list is ByRef, so a Nothing list is replaced
    ''' and the caller receives it. A Nothing key on either side raises, and the result is False.
    ''' </summary>
    Public Shared Function MergeOrAdd(ByRef TaskScheduleConfig As List(Of cls_TaskScheduleConfig), ByVal typNewConfig As cls_TaskScheduleConfig, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try

            Dim bNew As Boolean = True

            If TaskScheduleConfig Is Nothing Then
                TaskScheduleConfig = New List(Of cls_TaskScheduleConfig)
            End If

            For Each line In TaskScheduleConfig

                If line._ConfigKey.ToUpper.Trim = typNewConfig._ConfigKey.ToUpper.Trim Then
                    bNew = False
                    line.ConfigValue = typNewConfig.ConfigValue
                    line._Active = typNewConfig._Active
                End If
            Next

            If bNew Then
                TaskScheduleConfig.Add(typNewConfig)
            End If

            bResult = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Creates an active line for ConfigKey and merges it. The list is passed ByVal, so a Nothing
    ''' list is only replaced inside the call; the caller must supply an existing list to see the
    ''' value.
    ''' </summary>
    Public Shared Function MergeOrAdd(ByVal TaskScheduleConfig As List(Of cls_TaskScheduleConfig), ByVal ConfigKey As String, ByVal ConfigValue As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean
        Try
            Dim typTaskScheduleConfig As New cls_TaskScheduleConfig(ConfigKey, typConnection)
            typTaskScheduleConfig._Active = DBConnector.YesNoType.Yes
            typTaskScheduleConfig.ConfigValue = ConfigValue

            bResult = MergeOrAdd(TaskScheduleConfig, typTaskScheduleConfig, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception skips to Err_Function, which forces the result to False.
            GoTo Err_Function
        End Try
        ' The success path jumps over Err_Function, so the merge result is returned unchanged.
        GoTo Exit_Function
Err_Function:
        bResult = False
Exit_Function:
        Return bResult
    End Function

End Class
