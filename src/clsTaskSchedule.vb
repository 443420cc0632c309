' Reads, writes and queries rows of the TaskSchedule table, turning result rows into
' cls_TaskSchedule objects and turning those objects back into SQL text. Reads build their query
' with GetSQL_TaskSchedule, which joins each schedule to its Param task row, and then map rows
' through Populate_TaskSchedule. The Get methods can also load day/time lines and config lines
' through their own classes. A save chooses update or insert by ID, runs the main statement, then
' saves day/time lines, config lines and groups in that order, inside one transaction owned either
' here or by the caller. End, pause and heartbeat requests are stored as TaskSchedule rows of
' special task types, and two helpers normalise typed times; errors go to the connection's
' handler, after which methods return False, a default object or an empty result.
Option Explicit On

Imports System.Drawing.Printing
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports DBConnector
Imports ICS_Enums
Imports System.Transactions
Imports DBConnector.modDBConnector
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports DevExpress.Utils

''' <summary>
''' All data work is done by Shared members that take the connection as a parameter. The one
''' instance member is GetDetails, which AdvancedTextBox calls through iGetDetails to resolve a
''' typed ID, name or description.
''' </summary>
Public Class clsTaskSchedule
    Implements iGetDetails

#Region "Populate"

    ''' <summary>
    ''' Copies row lRow of the first table onto a new cls_TaskSchedule. The row must carry every
    ''' column that GetSQL_TaskSchedule produces. Dates and times are guarded against NULL; the
    ''' other columns are assigned directly, so a DBNull there raises an exception that is caught
    ''' below, and the object comes back only partly filled. An empty dataset returns the
    ''' unpopulated default object with TaskType Undefined.
    ''' </summary>
    Public Shared Function Populate_TaskSchedule(ByVal dtsDataset As DataSet,
                                                ByVal typConnection As clsConnectionVars,
                                                Optional ByVal lRow As Long = 0) As cls_TaskSchedule
        Dim rowCurrent As DataRow
        ' The object is created before the Try, so the caller always gets an object back, even
        ' when reading fails.
        Dim typTaskSchedule As cls_TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.Undefined)

        Try
            ' DatasetIsEmpty has three outcomes. False means there are rows to read, True means an
            ' empty result, and Error means the query failed. The True case does nothing here.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    'Get the Current datarow
                    rowCurrent = dtsDataset.Tables(0).Rows(lRow)
                    With typTaskSchedule
                        .ID = rowCurrent.Item("ID")
                        .TaskType = rowCurrent.Item("TaskType")
                        .ScheduleName = rowCurrent.Item("ScheduleName").ToString
                        .Description = rowCurrent.Item("Description").ToString
                        .Enabled = rowCurrent.Item("Enabled")
                        .AutoSchedule = rowCurrent.Item("AutoSchedule")
                        .TaskID = rowCurrent.Item("TaskID")
                        .ReferenceID = rowCurrent.Item("ReferenceID")
                        .SchedulerInstance = rowCurrent.Item("SchedulerInstance")
                        ' Date and time columns are assigned only when the column is not NULL.
                        ' Otherwise the property keeps the value the constructor gave it, and the
                        ' insert and update SQL later writes that value back through Date2SQL.
                        If Not IsDBNull(rowCurrent.Item("ScheduleStart")) Then .TaskFrequency.ScheduleStart = rowCurrent.Item("ScheduleStart")
                        If Not IsDBNull(rowCurrent.Item("ScheduleEnd")) Then .TaskFrequency.ScheduleEnd = rowCurrent.Item("ScheduleEnd")
                        .TaskFrequency.ScheduleType = rowCurrent.Item("ScheduleType")
                        .TaskFrequency.Seconds = rowCurrent.Item("Seconds")
                        .TaskFrequency.ExcludeWeekends = rowCurrent.Item("ExcludeWeekends")
                        .TaskFrequency.WeekendType = rowCurrent.Item("WeekendType")
                        .TaskFrequency.RunLastFirstDOM = rowCurrent.Item("RunLastFirstDOM")
                        .TaskFrequency.PrevFollMonth = rowCurrent.Item("PrevFollMonth")
                        If Not IsDBNull(rowCurrent.Item("ScheduleStartTime")) Then .TaskFrequency.ScheduleStartTime = rowCurrent.Item("ScheduleStartTime")
                        If Not IsDBNull(rowCurrent.Item("ScheduleEndTime")) Then .TaskFrequency.ScheduleEndTime = rowCurrent.Item("ScheduleEndTime")
                        If Not IsDBNull(rowCurrent.Item("LastUpdated")) Then .LastUpdated = rowCurrent.Item("LastUpdated")
                        .UserID = rowCurrent.Item("UserID")
                        If Not IsDBNull(rowCurrent.Item("DateCreated")) Then .DateCreated = rowCurrent.Item("DateCreated")
                        .CreatedByID = rowCurrent.Item("CreatedByID")
                        .SchedulerInstance = rowCurrent.Item("SchedulerInstance")
                        ' The start and end times are kept in two places: inside TaskFrequency,
                        ' which the save SQL writes, and on the schedule itself. Both are filled
                        ' from the same columns.
                        If Not IsDBNull(rowCurrent.Item("ScheduleStartTime")) Then .ScheduleStartTime = rowCurrent.Item("ScheduleStartTime")
                        If Not IsDBNull(rowCurrent.Item("ScheduleEndTime")) Then .ScheduleEndTime = rowCurrent.Item("ScheduleEndTime")
                        .RunNow = rowCurrent.Item("RunNow")
                        .MaxRunTimeSeconds = rowCurrent.Item("MaxRunTimeSeconds")
                        .AbortNow = rowCurrent.Item("AbortNow")
                        .MaxInstances = rowCurrent.Item("MaxInstances")

                        ' These Task columns come through ISNULL in GetSQL_TaskSchedule. A
                        ' schedule whose TaskID has no matching Param row therefore gets empty
                        ' strings and 0 here instead of DBNull. They are written to the backing
                        ' fields directly rather than through properties.
                        ._TaskCode = rowCurrent.Item("TaskCode")
                        ._TaskDescription = rowCurrent.Item("TaskDescription")
                        ._TaskName = rowCurrent.Item("TaskName")
                        ._DLLName = rowCurrent.Item("DLLName")
                        ._ClassName = rowCurrent.Item("ClassName")
                        ._Active = rowCurrent.Item("Active")
                    End With

                    rowCurrent = Nothing
                ' The query failed. The connector's stored exception is reported, and the empty
                ' default object is still returned.
                Case TrueFalseErrorType.Error
                    With typConnection
                        .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                    End With
            End Select
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return typTaskSchedule
    End Function
#End Region

#Region "Save / Insert / Update"
    ''' <summary>
    ''' Chooses between update and insert. For new schedules it skips the write entirely when
    ''' nothing is worth storing. bWithinTransaction is passed through unchanged, so the caller
    ''' decides who owns the transaction.
    ''' </summary>
    Public Shared Function SaveTaskSchedule(ByVal typTaskSchedule As cls_TaskSchedule, ByVal typConnection As clsConnectionVars, ByVal bWithinTransaction As Boolean) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' A positive ID means the row already exists. 0 and negative IDs are treated as new.
            If typTaskSchedule.ID > 0 Then
                bReturn = UpdateTaskSchedule(typTaskSchedule, typConnection, bWithinTransaction)
            Else
                ' A new schedule is inserted only if it is enabled or has at least one day/time
                ' line. For example, a new schedule with Enabled = No and no day/time lines writes
                ' nothing and still returns True, so callers can save an untouched form without
                ' creating a row.
                If typTaskSchedule.Enabled = YesNoType.Yes Or typTaskSchedule.TaskFrequency.TaskScheduleDayTime.Count > 0 Then
                    bReturn = InsertTaskSchedule(typTaskSchedule, typConnection, bWithinTransaction)
                Else
                    bReturn = True
                End If
            End If

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Updates the schedule row and then its child rows as one unit. With bWithinTransaction False,
    ''' this method begins, commits or rolls back the transaction itself. With True, the caller has
    ''' already begun a transaction and must commit or roll it back.
    ''' </summary>
    Public Shared Function UpdateTaskSchedule(ByVal typTaskSchedule As cls_TaskSchedule,
                                                  ByVal typConnection As clsConnectionVars,
                                                  Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQL As String

        Try
            sSQL = ""
            If bWithinTransaction Then
                bReturn = True
            Else
                bReturn = typConnection.dbcConnector.BeginTransaction()
            End If

            sSQL = GetSQL_Update_TaskSchedule(typTaskSchedule, typConnection)
            ' ExecTransaction runs the UPDATE inside the open transaction. Its result decides
            ' whether any child rows are saved.
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturn Then
                With typTaskSchedule

                    ' Every config line is stamped with this schedule's ID and TaskID before
                    ' saving, so lines added in memory point at the right parent.
                    If .TaskScheduleConfig IsNot Nothing Then
                        For Each typTaskScheduleConfig In .TaskScheduleConfig
                            typTaskScheduleConfig.TaskScheduleID = .ID
                            typTaskScheduleConfig.TaskID = .TaskID
                        Next
                    End If

                    ' True is passed so the day/time save joins this transaction instead of
                    ' opening its own. The order is day/time lines, then config lines, then
                    ' groups. Each step runs only if the previous one succeeded.
                    bReturn = clsTaskScheduleDayTime.SaveTaskScheduleDayTime(.TaskFrequency, .ID, typConnection, True)

                    If bReturn Then
                        bReturn = clsTaskScheduleConfig.SaveTaskScheduleConfig(.TaskScheduleConfig, .ID, typConnection, True)
                    End If

                    If bReturn Then
                        bReturn = clsTaskScheduleGroups.SaveTaskScheduleGroups(typTaskSchedule, typConnection)
                    End If

                End With

            End If

            ' Commit and rollback happen only when this method opened the transaction.
            If Not bWithinTransaction Then
                If bReturn Then
                    bReturn = typConnection.dbcConnector.CommitTransaction
                End If

                ' This covers both a failed step and a failed commit. Everything since
                ' BeginTransaction is undone, and the connector's last error is reported.
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    With typConnection
                        .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                    End With
                End If
            End If

        Catch ex As System.Exception
            ' When the caller owns the transaction, it is left open for the caller to roll back.
            ' The exception is still reported.
            If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts a new schedule row, reads its identity, then saves child rows against that new ID in
    ''' one transaction. Transaction ownership follows bWithinTransaction, as in UpdateTaskSchedule.
    ''' </summary>
    Public Shared Function InsertTaskSchedule(ByVal typTaskSchedule As cls_TaskSchedule,
                                                  ByVal typConnection As clsConnectionVars,
                                                  Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQL As String

        Try
            sSQL = ""
            If bWithinTransaction Then
                bReturn = True
            Else
                bReturn = typConnection.dbcConnector.BeginTransaction()
            End If


            sSQL = GetSQL_Insert_TaskSchedule(typTaskSchedule, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturn Then
                ' The identity must be read straight after the INSERT, before any other statement
                ' runs on the connection. Otherwise it could return the key of a child row.
                With typTaskSchedule
                    'Identity Field - this should be the first call after the insert
                    .ID = typConnection.dbcConnector.Identity


                    ' Config lines are stamped with the new ID here, because they were built
                    ' before the schedule had one.
                    If .TaskScheduleConfig IsNot Nothing Then
                        For Each typTaskScheduleConfig In .TaskScheduleConfig
                            typTaskScheduleConfig.TaskScheduleID = .ID
                            typTaskScheduleConfig.TaskID = .TaskID
                        Next
                    End If

                    ' Day/time lines need the new ID as their parent key, so they can only be
                    ' saved after the identity is known. True keeps them in this transaction.
                    bReturn = clsTaskScheduleDayTime.SaveTaskScheduleDayTime(.TaskFrequency, .ID, typConnection, True)

                    If bReturn Then
                        bReturn = clsTaskScheduleConfig.SaveTaskScheduleConfig(.TaskScheduleConfig, .ID, typConnection, True)
                    End If

                End With

            End If
            ' Groups are saved last, and only if all earlier steps succeeded. They receive the
            ' schedule object, which now carries its new ID.
            If bReturn Then
                bReturn = clsTaskScheduleGroups.SaveTaskScheduleGroups(typTaskSchedule, typConnection)
            End If

            ' Only a transaction this method began is committed. On failure it is rolled back and
            ' the connector's error is reported.
            If Not bWithinTransaction Then
                If bReturn Then
                    bReturn = typConnection.dbcConnector.CommitTransaction
                End If

                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    With typConnection
                        .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                    End With
                End If
            End If

        Catch ex As System.Exception
            ' On an exception, the rollback happens only if this method owns the transaction.
            If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds the INSERT text for one schedule. Strings go through Str2SQL and dates through
    ''' Date2SQL. Numeric and enum values are concatenated as they are.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TaskSchedule(ByVal typTaskSchedule As cls_TaskSchedule, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTaskSchedule
                ' A zero UserID is replaced with the current handler user. This changes the object
                ' the caller passed in, not just the SQL.
                If .UserID = 0 Then .UserID = typConnection.chlHandler.UserID
                ' The column list and the VALUES list must stay in the same order. A new column
                ' has to be added to both lists at the same position.
                sSQL = " INSERT INTO [TaskSchedule] "
                sSQL &= " ( "
                sSQL &= "  [ScheduleName] "
                sSQL &= ", [Description] "
                sSQL &= ", [Enabled] "
                sSQL &= ", [AutoSchedule] "
                sSQL &= ", [TaskID] "
                sSQL &= ", [TaskType] "
                sSQL &= ", [ReferenceID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [UserID] "
                sSQL &= ", [DateCreated] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [SchedulerInstance] "
                sSQL &= ", [ScheduleStart] "
                sSQL &= ", [ScheduleEnd] "
                sSQL &= ", [ScheduleType] "
                sSQL &= ", [Seconds] "
                sSQL &= ", [ExcludeWeekends] "
                sSQL &= ", [WeekendType] "
                sSQL &= ", [RunLastFirstDOM] "
                sSQL &= ", [PrevFollMonth] "
                sSQL &= ", [ScheduleStartTime] "
                sSQL &= ", [ScheduleEndTime] "
                sSQL &= ", [MaxRunTimeSeconds] "
                sSQL &= ", [AbortNow]"
                sSQL &= ", [MaxInstances]"
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.ScheduleName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .Enabled
                sSQL &= ", " & .AutoSchedule
                sSQL &= ", " & .TaskID
                sSQL &= ", " & .TaskType
                sSQL &= ", " & .ReferenceID
                ' LastUpdated and DateCreated use the database server's clock. The object's own
                ' DateCreated is not written.
                sSQL &= ", " & "getdate() "
                sSQL &= ", " & .UserID
                sSQL &= ", " & "getdate() "
                ' CreatedByID is always the user logged on to the handler, whatever .CreatedByID
                ' holds.
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", " & .SchedulerInstance
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TaskFrequency.ScheduleStart)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TaskFrequency.ScheduleEnd)
                sSQL &= ", " & .TaskFrequency.ScheduleType
                sSQL &= ", " & .TaskFrequency.Seconds
                sSQL &= ", " & .TaskFrequency.ExcludeWeekends
                sSQL &= ", " & .TaskFrequency.WeekendType
                sSQL &= ", " & .TaskFrequency.RunLastFirstDOM
                sSQL &= ", " & .TaskFrequency.PrevFollMonth
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TaskFrequency.ScheduleStartTime)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TaskFrequency.ScheduleEndTime)
                sSQL &= ", " & .MaxRunTimeSeconds
                sSQL &= ", " & .AbortNow
                sSQL &= ", " & .MaxInstances
                sSQL &= " ) "
            End With
        Catch ex As System.Exception
            ' On an exception, the returned text is an EXEC of LogCriticalError naming this
            ' method. A caller that runs the result therefore logs the failure instead of running
            ' an empty statement.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Builds the UPDATE for the row with the object's ID. It rewrites every editable column from
    ''' the object, so any value not loaded into the object is written back as the object's default.
    ''' DateCreated, CreatedByID and RunNow are not touched.
    ''' </summary>
    Public Shared Function GetSQL_Update_TaskSchedule(ByVal typTaskSchedule As cls_TaskSchedule, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTaskSchedule
                ' As in the insert, a zero UserID is filled from the handler and stored on the
                ' passed object.
                If .UserID = 0 Then .UserID = typConnection.chlHandler.UserID
                sSQL = " UPDATE [TaskSchedule] "
                sSQL &= " SET "
                sSQL &= "  [ScheduleName] = " & typConnection.dbcConnector.Str2SQL(.ScheduleName)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [Enabled] = " & .Enabled
                sSQL &= ", [AutoSchedule] = " & .AutoSchedule
                sSQL &= ", [TaskID] = " & .TaskID
                sSQL &= ", [TaskType] = " & .TaskType
                sSQL &= ", [ReferenceID] = " & .ReferenceID
                sSQL &= ", [ScheduleStart] = " & typConnection.dbcConnector.Date2SQL(.TaskFrequency.ScheduleStart)
                sSQL &= ", [ScheduleEnd] = " & typConnection.dbcConnector.Date2SQL(.TaskFrequency.ScheduleEnd)
                sSQL &= ", [ScheduleType] = " & .TaskFrequency.ScheduleType
                sSQL &= ", [Seconds] = " & .TaskFrequency.Seconds
                sSQL &= ", [ExcludeWeekends] = " & .TaskFrequency.ExcludeWeekends
                sSQL &= ", [WeekendType] = " & .TaskFrequency.WeekendType
                sSQL &= ", [RunLastFirstDOM] = " & .TaskFrequency.RunLastFirstDOM
                sSQL &= ", [PrevFollMonth] = " & .TaskFrequency.PrevFollMonth
                ' LastUpdated always takes the server time, whatever value the object holds.
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [UserID] = " & .UserID
                sSQL &= ", [SchedulerInstance] = " & .SchedulerInstance
                sSQL &= ", [ScheduleStartTime] = " & typConnection.dbcConnector.Date2SQL(.TaskFrequency.ScheduleStartTime)
                sSQL &= ", [ScheduleEndTime] = " & typConnection.dbcConnector.Date2SQL(.TaskFrequency.ScheduleEndTime)
                sSQL &= ", [MaxRunTimeSeconds] = " & .MaxRunTimeSeconds
                sSQL &= ", [AbortNow] = " & .AbortNow
                sSQL &= ", [MaxInstances] = " & .MaxInstances
                ' The WHERE clause uses only the ID, so exactly the row loaded earlier is changed.
                ' An ID with no row changes nothing.
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As System.Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


#End Region

#Region "Delete"

    ''' <summary>
    ''' Returns the DELETE text for one schedule by ID without running it. Child rows such as
    ''' day/time and config lines are not part of this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskSchedule(ByVal typTaskSchedule As cls_TaskSchedule, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [TaskSchedule] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTaskSchedule.ID

        Catch ex As System.Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

#Region "Alter"

#End Region

#Region "Get"

    ''' <summary>
    ''' Builds the standard read query. It wraps the schedule-plus-task select in a derived table
    ''' named TaskSchedule. Because of that, sCondition can filter on output names such as TaskCode
    ''' or Active, and qualify columns as [TaskSchedule].[ID]. sCondition is appended verbatim, so
    ''' it must be empty, meaning every row, or start with WHERE, with any strings already quoted.
    ''' </summary>
    Public Shared Function GetSQL_TaskSchedule(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT * FROM "
            sSQL &= "( "
            sSQL &= "  SELECT "
            sSQL &= "  TS.[ID] "
            sSQL &= ", TS.[ScheduleName] "
            sSQL &= ", TS.[Description] "
            sSQL &= ", TS.[Enabled] "
            sSQL &= ", TS.[AutoSchedule] "
            sSQL &= ", TS.[TaskID] "
            sSQL &= ", TS.[TaskType] "
            sSQL &= ", TS.[ReferenceID] "
            sSQL &= ", TS.[ScheduleStart] "
            sSQL &= ", TS.[ScheduleEnd] "
            sSQL &= ", TS.[ScheduleType] "
            sSQL &= ", TS.[Seconds] "
            sSQL &= ", TS.[ExcludeWeekends] "
            sSQL &= ", TS.[WeekendType] "
            sSQL &= ", TS.[RunLastFirstDOM] "
            sSQL &= ", TS.[PrevFollMonth] "
            sSQL &= ", TS.[LastUpdated] "
            sSQL &= ", TS.[UserID] "
            sSQL &= ", TS.[DateCreated] "
            sSQL &= ", TS.[CreatedByID] "
            sSQL &= ", TS.[RunNow] "
            sSQL &= ", TS.[MaxRunTimeSeconds]"
            sSQL &= ", TS.[AbortNow]"
            ' MaxInstances is read from the TaskSchedule column that insert and update write
            ' (0 when the column is NULL), so a saved value is what comes back here.
            sSQL &= ", ISNULL(TS.[MaxInstances], 0) AS MaxInstances "
            sSQL &= ", TS.[SchedulerInstance] "
            ' The task fields come from the Param row and go through ISNULL, so
            ' Populate_TaskSchedule never sees DBNull in them.
            sSQL &= ", ISNULL([Task].[Code],'') AS TaskCode "
            sSQL &= ", ISNULL([Task].[Description],'') AS TaskDescription "
            sSQL &= ", ISNULL([Task].[TextField1],'') AS TaskName "
            sSQL &= ", ISNULL([Task].[TextField2],'') AS DLLName "
            sSQL &= ", ISNULL([Task].[TextField3],'') AS ClassName "
            sSQL &= ", ISNULL([Task].[Active],0) AS Active "
            sSQL &= ", TS.[ScheduleStartTime] "
            sSQL &= ", TS.[ScheduleEndTime] "
            ' The two timestamps get separate aliases, so the schedule's and the Param row's
            ' LastUpdated can be told apart in one row.
            sSQL &= ", TS.[LastUpdated] As TaskScheduleLastUpdated "
            sSQL &= ", [Task].[LastUpdated] As TaskParamLastUpdated "

            sSQL &= " FROM [TaskSchedule] TS "
            ' With a LEFT JOIN, schedules still appear when TaskID matches no Param row. An
            ' example is a control row inserted with TaskID 0 because its Param lookup found
            ' nothing.
            sSQL &= " LEFT JOIN Param AS [Task] "
            sSQL &= "     ON [Task].[ID] = [TS].[TaskID] "
            sSQL &= " ) AS TaskSchedule "

            ' Appending after the closing alias makes the condition apply to the derived table,
            ' not to the inner join.
            sSQL &= sCondition


        Catch ex As System.Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

    ''' <summary>
    ''' Builds an UPDATE that disables schedules and clears RunNow, stamping the time and the
    ''' current user. An empty sCondition gives no WHERE, so the statement covers every row in the
    ''' table.
    ''' </summary>
    Public Shared Function GetSQL_DisableTaskSchedule(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE [TaskSchedule] "
            sSQL &= " SET "
            sSQL &= "  [Enabled] = 0 "
            sSQL &= ", [RunNow] = 0 "
            sSQL &= ", [LastUpdated] = getdate() "
            sSQL &= ", [UserID] = " & typConnection.chlHandler.UserID
            sSQL &= sCondition


        Catch ex As System.Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Loads one schedule by ID through the clause-based overload. A missing ID returns a default
    ''' object with Enabled 0.
    ''' </summary>
    Public Shared Function GetTaskSchedule(ByVal lTaskScheduleID As Long,
                                        ByVal typConnection As clsConnectionVars,
                                        Optional ByVal bGetDetails As Boolean = False) As cls_TaskSchedule
        Dim typTaskSchedule As cls_TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.Undefined)

        Try
            typTaskSchedule = GetTaskSchedule(" WHERE [ID] = " & lTaskScheduleID, typConnection, bGetDetails)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return typTaskSchedule
    End Function


    ''' <summary>
    ''' Finds the schedule attached to a reference record of a given task type. The enum is
    ''' converted with CInt, so the SQL compares numbers.
    ''' </summary>
    Public Shared Function GetTaskSchedule(ByVal iTaskType As eTaskType, ByVal lReferenceID As Long,
                                        ByVal typConnection As clsConnectionVars,
                                        Optional ByVal bGetDetails As Boolean = False) As cls_TaskSchedule
        Dim typTaskSchedule As cls_TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.Undefined)

        Try
            typTaskSchedule = GetTaskSchedule(" WHERE TaskType = " & CInt(iTaskType) & " AND [ReferenceID] = " & lReferenceID, typConnection, bGetDetails)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return typTaskSchedule
    End Function


    ''' <summary>
    ''' Runs GetSQL_TaskSchedule with the given clause and maps the first row. When bGetDetails is
    ''' set, it also loads day/time lines and config lines for that schedule.
    ''' </summary>
    Public Shared Function GetTaskSchedule(ByVal sSearchClause As String,
                         ByVal typConnection As clsConnectionVars,
                         Optional ByVal bGetDetails As Boolean = False) As cls_TaskSchedule
        Dim typTaskSchedule As cls_TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.Undefined)
        Dim sSQL As String
        Dim dtsDataset As DataSet

        Try
            sSQL = ""
            sSQL = GetSQL_TaskSchedule(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    With typConnection
                        .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                    End With
                Case TrueFalseErrorType.True
                    ' No match leaves the default object with Enabled 0 and no ID, which callers
                    ' can test to tell that nothing was found.
                    typTaskSchedule.Enabled = 0
                Case TrueFalseErrorType.False
                    ' Populate_TaskSchedule reads row 0 by default. If the clause matches several
                    ' schedules, only the first one returned is used.
                    typTaskSchedule = Populate_TaskSchedule(dtsDataset, typConnection)
                    If bGetDetails Then
                        With typTaskSchedule
                            .TaskFrequency.TaskScheduleDayTime = clsTaskScheduleDayTime.GetTaskScheduleDayTime_Lines(.ID, typConnection)
                            ' General config is always excluded here (False). GetTaskSchedules
                            ' lets the caller choose.
                            .TaskScheduleConfig = clsTaskScheduleConfig.GetTaskScheduleConfig_Lines(.ID, typConnection, False)
                        End With
                    End If
            End Select
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return typTaskSchedule
    End Function


    ''' <summary>
    ''' Returns one object per matching row, optionally with details. Empty and failed queries both
    ''' give an empty list.
    ''' </summary>
    Public Shared Function GetTaskSchedules(ByVal sSearchClause As String,
                                        ByVal typConnection As clsConnectionVars,
                                        Optional ByVal bGetDetails As Boolean = False,
                                        Optional ByVal bIncludeGeneralConfig As Boolean = False) As List(Of cls_TaskSchedule)
        Dim colTaskSchedules As New List(Of cls_TaskSchedule)
        Dim typTaskSchedule As cls_TaskSchedule
        Dim sSQL As String
        Dim dtsDataset As DataSet

        Try
            sSQL = ""
            sSQL = GetSQL_TaskSchedule(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    With typConnection
                        .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                    End With
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' With bGetDetails set, each row adds two more queries. For example, 10
                    ' schedules cost 1 + 2 × 10 = 21 queries. If an exception occurs partway, the
                    ' rows already added are still returned.
                    For i = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        typTaskSchedule = Populate_TaskSchedule(dtsDataset, typConnection, i)
                        If bGetDetails Then
                            With typTaskSchedule
                                .TaskFrequency.TaskScheduleDayTime = clsTaskScheduleDayTime.GetTaskScheduleDayTime_Lines(.ID, typConnection)
                                .TaskScheduleConfig = clsTaskScheduleConfig.GetTaskScheduleConfig_Lines(.ID, typConnection, bIncludeGeneralConfig)
                            End With
                        End If
                        colTaskSchedules.Add(typTaskSchedule)
                    Next
            End Select

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return colTaskSchedules
    End Function


    ''' <summary>
    ''' Returns True when at least one enabled End Task Scheduler row exists. A disabled one, as
    ''' left by RequestEndScheduler_Remove, does not count.
    ''' </summary>
    Public Shared Function isEndRequested(ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT COUNT(ID) FROM TaskSchedule WHERE Enabled = 1 AND TaskType = " & eTaskType.EndTaskScheduler
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                ' The count is read from an untyped cell, so the comparison with 0 is late bound.
                If dtsDataset.Tables(0).Rows(0)(0) > 0 Then
                    bReturn = True
                End If
            End If


        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Works the same way as isEndRequested, but for enabled Pause Task Scheduler rows.
    ''' </summary>
    Public Shared Function isPauseRequested(ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT COUNT(ID) FROM TaskSchedule WHERE Enabled = 1 AND TaskType = " & eTaskType.PauseTaskScheduler
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                If dtsDataset.Tables(0).Rows(0)(0) > 0 Then
                    bReturn = True
                End If
            End If


        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Records a request to end the scheduler as a TaskSchedule row of type EndTaskScheduler. The
    ''' first request inserts that row. Later requests re-enable the existing row, so at most one
    ''' such row is created here.
    ''' </summary>
    Public Shared Function RequestEndScheduler(ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As New DataSet
            Dim typTaskSchedule As New cls_TaskSchedule(typConnection, eTaskType.Undefined)
            Dim lEndTaskSchedulerID As Long = 0

            'Clear out previous times - in case over-run results in missed break
            sSQL = "UPDATE TaskSchedule set DateLastRunSkipped = NULL "
            ' This UPDATE has no WHERE, so it clears DateLastRunSkipped on every schedule, not
            ' just the control row. Its result is replaced by the later steps.
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            ' we only want to put the request in if it is not requested.
            ' if there is another session actioning the request, then we have asked for two ends,
            ' which would mean there is an accidental second instance that might not start again.
            sSQL = "SELECT COUNT(ID) FROM TaskSchedule WHERE TaskType = " & eTaskType.EndTaskScheduler

            ' The count ignores Enabled. A disabled End row left from an earlier request therefore
            ' sends the call down the re-enable path rather than inserting a second row.
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                If dtsDataset.Tables(0).Rows(0)(0) = 0 Then

                    ' Looks up the Param task row that End rows point at. If none is found,
                    ' lEndTaskSchedulerID stays 0 and the row is inserted with TaskID 0.
                    sSQL = "SELECT ID FROM Param WHERE Code = 'END_TASK_SCHEDULE' AND Param.Param = 'TASKSCHEDULE' "
                    dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
                    If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                        lEndTaskSchedulerID = dtsDataset.Tables(0).Rows(0)(0)
                    End If

                    ' ID 0 and Enabled 1 describe a new, active request. isEndRequested reports it
                    ' as soon as the insert commits.
                    typTaskSchedule.ID = 0
                    typTaskSchedule.Description = "End Task Scheduler - no more requests"
                    typTaskSchedule.Enabled = 1
                    typTaskSchedule.ScheduleName = "End Task Scheduler"
                    typTaskSchedule.TaskType = eTaskType.EndTaskScheduler
                    typTaskSchedule.TaskID = lEndTaskSchedulerID
                    typTaskSchedule.UserID = typConnection.chlHandler.UserID
                    typTaskSchedule.DateCreated = DateTime.Now
                    typTaskSchedule.CreatedByID = typConnection.chlHandler.UserID

                    ' InsertTaskSchedule runs in its own transaction, because bWithinTransaction
                    ' defaults to False. Returning here stops the re-enable UPDATE below from also
                    ' running.
                    bReturn = InsertTaskSchedule(typTaskSchedule, typConnection)

                    Return bReturn
                End If
            End If

            ' Warm task request - process.

            sSQL = "UPDATE TaskSchedule set Enabled = 1, RunNow = 0, AbortNow = 0, DateLastRunCompleted = NULL , DateLastRun = " & typConnection.dbcConnector.Date2SQL(DateTime.Now) & " Where TaskType = '" & eTaskType.EndTaskScheduler & "'"
            ' Re-enables every End row: flags are cleared, DateLastRun is set to now and
            ' DateLastRunCompleted is set to NULL. This path is also taken when the count query
            ' fails or returns nothing. TaskType is compared with a quoted number.
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function


    ''' <summary>
    ''' Works like RequestEndScheduler, but for PauseTaskScheduler rows and the PAUSE_TASK_SCHEDULE
    ''' Param entry.
    ''' </summary>
    Public Shared Function RequestPauseScheduler(ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As New DataSet
            Dim typTaskSchedule As New cls_TaskSchedule(typConnection, eTaskType.Undefined)
            Dim lPauseTaskSchedulerID As Long = 0

            'Clear out previous times - in case over-run results in missed break
            sSQL = "UPDATE TaskSchedule set DateLastRunSkipped = NULL "
            ' This also has no WHERE, so it clears DateLastRunSkipped on every schedule.
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            ' we only want to put the request in if it is not requested.
            ' if there is another session actioning the request, then we have asked for two ends,
            ' which would mean there is an accidental second instance that might not start again.
            sSQL = "SELECT COUNT(ID) FROM TaskSchedule WHERE TaskType = " & eTaskType.PauseTaskScheduler

            ' Disabled Pause rows are counted too, so an earlier request is reused rather than
            ' duplicated.
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                If dtsDataset.Tables(0).Rows(0)(0) = 0 Then

                    sSQL = "SELECT ID FROM Param WHERE Code = 'PAUSE_TASK_SCHEDULE' AND Param.Param = 'TASKSCHEDULE' "
                    dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
                    If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                        lPauseTaskSchedulerID = dtsDataset.Tables(0).Rows(0)(0)
                    End If

                    typTaskSchedule.ID = 0
                    typTaskSchedule.Description = "Pause Task Scheduler - no more requests"
                    typTaskSchedule.Enabled = 1
                    typTaskSchedule.ScheduleName = "Pause Task Scheduler"
                    typTaskSchedule.TaskType = eTaskType.PauseTaskScheduler
                    typTaskSchedule.TaskID = lPauseTaskSchedulerID
                    typTaskSchedule.UserID = typConnection.chlHandler.UserID
                    typTaskSchedule.DateCreated = DateTime.Now
                    typTaskSchedule.CreatedByID = typConnection.chlHandler.UserID

                    ' If the Param lookup found nothing, the new pause row gets TaskID 0. It runs
                    ' in its own transaction, and the method returns straight away.
                    bReturn = InsertTaskSchedule(typTaskSchedule, typConnection)

                    Return bReturn
                End If
            End If

            ' Warm task request - process.

            sSQL = "UPDATE TaskSchedule set Enabled = 1, RunNow = 0, AbortNow = 0, DateLastRunCompleted = NULL , DateLastRun = " & typConnection.dbcConnector.Date2SQL(DateTime.Now) & " Where TaskType = '" & eTaskType.PauseTaskScheduler & "'"
            ' Re-enables the existing Pause rows and marks a new run start with
            ' DateLastRunCompleted cleared.
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function


    ''' <summary>
    ''' Withdraws an end request by disabling every End row and stamping DateLastRunCompleted with
    ''' now. Afterwards isEndRequested returns False, and the next RequestEndScheduler reuses the
    ''' row through the re-enable path.
    ''' </summary>
    Public Shared Function RequestEndScheduler_Remove(ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            'send to remove if we want to remove the request - should only be done when taskScheduler is stopping following approval.
            sSQL = "UPDATE TaskSchedule set Enabled = 0, RunNow = 0, AbortNow = 0, DateLastRunCompleted = " & typConnection.dbcConnector.Date2SQL(DateTime.Now) & " Where TaskType = '" & eTaskType.EndTaskScheduler & "'"
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Does the same for Pause rows. Afterwards isPauseRequested returns False.
    ''' </summary>
    Public Shared Function RequestPauseScheduler_Remove(ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            'send to remove if we want to remove the request - should only be done when taskScheduler is stopping following approval.
            sSQL = "UPDATE TaskSchedule set Enabled = 0, RunNow = 0, AbortNow = 0, DateLastRunCompleted = " & typConnection.dbcConnector.Date2SQL(DateTime.Now) & " Where TaskType = '" & eTaskType.PauseTaskScheduler & "'"
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Creates the heartbeat schedule row once. It returns True only when a new row was inserted.
    ''' False means the row already exists, the TASK_SCHEDULER_HEARTBEAT Param entry is missing, or
    ''' the insert failed.
    ''' </summary>
    Public Shared Function AddHeartbeatTask(ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As New DataSet
            Dim typTaskSchedule As New cls_TaskSchedule(typConnection, eTaskType.Undefined)
            Dim lThisTaskScheduleID As Long = 0

            sSQL = "SELECT COUNT(ID) FROM TaskSchedule WHERE TaskType = " & eTaskType.TaskSchedulerHeartBeat

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                If dtsDataset.Tables(0).Rows(0)(0) = 0 Then

                    sSQL = "SELECT ID FROM Param WHERE Code = 'TASK_SCHEDULER_HEARTBEAT' AND Param.Param = 'TASKSCHEDULE' "
                    dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
                    If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                        lThisTaskScheduleID = dtsDataset.Tables(0).Rows(0)(0)
                    End If

                    typTaskSchedule.ID = 0
                    typTaskSchedule.Description = "Task Scheduler heartbeat only - no task"
                    ' The heartbeat row is stored disabled.
                    typTaskSchedule.Enabled = 0
                    typTaskSchedule.ScheduleName = "Task Scheduler heartbeat"
                    typTaskSchedule.TaskType = eTaskType.TaskSchedulerHeartBeat
                    typTaskSchedule.TaskID = lThisTaskScheduleID
                    typTaskSchedule.UserID = typConnection.chlHandler.UserID
                    typTaskSchedule.DateCreated = DateTime.Now
                    typTaskSchedule.CreatedByID = typConnection.chlHandler.UserID

                    ' Unlike the end and pause requests, no row is inserted when the Param entry
                    ' is missing, so a heartbeat row never has TaskID 0.
                    If lThisTaskScheduleID > 0 Then
                        bReturn = InsertTaskSchedule(typTaskSchedule, typConnection)
                    End If

                    ' Returns at once after the insert attempt. When a heartbeat row already
                    ' exists, control falls through and False is returned.
                    Return bReturn
                End If
            End If

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    'getDetails

    Function GetDetails(ByRef lID As Long,
                        ByRef sCode As String,
                        ByRef sDescription As String,
                        ByVal sSearch1 As String,
                        ByVal sSearch2 As String,
                        ByVal eSearch As eSearchField,
                        ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' Resolves one schedule for the lookup text box. It searches by ID, by schedule name
        ' (passed as sCode) or by description. On a unique match it fills all three ByRef outputs
        ' and returns True. No match, several matches and errors all return False.
        Dim sSQL As String
        Dim dtsDataset As DataSet

        Try
            'Build the sql
            sSQL = ""
            sSQL &= " SELECT "
            ' Name and description searches fetch at most two rows. That is enough to tell a
            ' unique match from an ambiguous one without reading the whole result.
            If eSearch <> eSearchField.ID Then sSQL &= " TOP 2 "
            sSQL &= "  [TaskSchedule].[ID] "
            sSQL &= ", [TaskSchedule].[ScheduleName] "
            sSQL &= ", [TaskSchedule].[Description] "
            sSQL &= " FROM [TaskSchedule] "
            ' For any eSearch value other than these three, no WHERE is added. The TOP 2 query
            ' then succeeds only if the table holds exactly one schedule.
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [TaskSchedule].[ID] = " & lID
            ElseIf eSearch = eSearchField.Code Then
                sSQL &= " WHERE [TaskSchedule].[ScheduleName] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
            ElseIf eSearch = eSearchField.Description Then
                sSQL &= " WHERE [TaskSchedule].[Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
            End If
            'Exec the sql
            dtsDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)
            ' Uses the handler's database object rather than a clsConnectionVars, because the text
            ' box passes only the handler.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the name or description is not unique. The outputs are left
                    ' unchanged and False is returned.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then Return False
                    'Load the details into the variables
                    sCode = dtsDataset.Tables(0).Rows(0).Item("ScheduleName")
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("Description")
                    lID = dtsDataset.Tables(0).Rows(0).Item("ID")
                    'Return the valie
                    Return True
                Case Else
                    'Return NoError - this else statement included just to show that there are 4 options, 
                    'included in the vb object.
            End Select

        Catch Exception As System.Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exception, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

        'We have reached the end of the function and no return type has been set as yet!!
        Return False
    End Function
    ''' <summary>
    ''' Checks whether another schedule already uses this ScheduleName. When editing, pass the
    ''' edited row's ID as lExceptID so its own name is not counted. The default 0 compares against
    ''' every row whose ID is not 0.
    ''' </summary>
    Public Shared Function IsExist_TaskSchedule(ByVal sCode As String, ByVal typConnection As clsConnectionVars, _
    Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQL As String
        Dim sCondition As String
        Dim dtsDataset As DataSet

        Try
            sSQL = ""
            sCondition = ""

            sCondition = " WHERE [TaskSchedule].[ScheduleName] = " & typConnection.dbcConnector.Str2SQL(sCode)
            sCondition &= " AND [TaskSchedule].[ID] <> " & lExceptID

            ' The condition uses the [TaskSchedule] prefix, which resolves against the derived
            ' table that GetSQL_TaskSchedule wraps around its join.
            sSQL = GetSQL_TaskSchedule(typConnection, sCondition)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    With typConnection
                        .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, _
                        Microsoft.VisualBasic.MsgBoxStyle.Critical)
                        ' A failed query returns False, the same as "not found". Callers cannot
                        ' tell the two apart from the result alone.
                        Return False
                    End With
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch Exception As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exception, _
            Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

        ' This is reached only after an exception, so the result there is False.
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns True when a row with this ID exists and False when it does not or when the query
    ''' fails.
    ''' </summary>
    Public Shared Function IsExist_TaskSchedule(ByVal lTaskScheduleID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQL As String
        Dim sCondition As String
        Dim dtsDataset As DataSet

        Try
            sSQL = ""
            sCondition = ""

            sCondition = " WHERE [TaskSchedule].[ID] = " & lTaskScheduleID.ToString

            sSQL = GetSQL_TaskSchedule(typConnection, sCondition)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    With typConnection
                        .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, _
                        Microsoft.VisualBasic.MsgBoxStyle.Critical)
                        Return False
                    End With
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch Exception As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exception, _
            Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function


    ''' <summary>
    ''' Disables one schedule and clears its RunNow flag. With lTaskScheduleID 0 or negative, no
    ''' WHERE is built, and every schedule in the table is disabled.
    ''' </summary>
    Public Shared Function DisableTask(ByVal typConnection As clsConnectionVars, Optional ByVal lTaskScheduleID As Long = 0) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            If lTaskScheduleID > 0 Then
                sCondition = " WHERE [TaskSchedule].[ID] = " & lTaskScheduleID.ToString
            End If

            sSQL = GetSQL_DisableTaskSchedule(sCondition, typConnection)

            ' A failed UPDATE is reported here and returned as False.
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then
                With typConnection
                    .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, _
                    Microsoft.VisualBasic.MsgBoxStyle.Critical)
                End With
            End If
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Flags one schedule to run now, recording when the request was made.
    ''' </summary>
    Public Shared Function RunTaskNow(ByVal typConnection As clsConnectionVars, ByVal lTaskScheduleID As Long) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = " UPDATE TaskSchedule "
            sSQL &= " SET RunNow = 1 "
            sSQL &= ", RunNowRequested = getdate() "
            ' Clearing DateLastRun and DateLastRunCompleted removes any record of a previous run,
            ' so the row no longer looks like it is mid-run or already finished.
            sSQL &= ", DateLastRun = NULL "
            sSQL &= ", DateLastRunCompleted = NULL "
            sSQL &= " WHERE TaskSchedule.ID = " & lTaskScheduleID

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then
                With typConnection
                    .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, _
                    Microsoft.VisualBasic.MsgBoxStyle.Critical)
                End With
            End If
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function


    ''' <summary>
    ''' Clears only the RunNow flag and leaves the run timestamps as they are.
    ''' </summary>
    Public Shared Function ResetRunTaskNow(ByVal typConnection As clsConnectionVars, ByVal lTaskScheduleID As Long) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = " UPDATE TaskSchedule "
            sSQL &= " SET RunNow = 0 "
            sSQL &= " WHERE TaskSchedule.ID = " & lTaskScheduleID

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then
                With typConnection
                    .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, _
                    Microsoft.VisualBasic.MsgBoxStyle.Critical)
                End With
            End If
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Marks runs that started but never finished for one scheduler instance as both completed and
    ''' skipped, using one timestamp for both. Pause and End control rows are left alone, so their
    ''' open requests survive.
    ''' </summary>
    Public Shared Function TidyUpEndTimes(ByVal typConnection As clsConnectionVars, ByVal iInstance As Integer) As Boolean
        Dim bResult As Boolean
        Try

            Dim datResetTime As System.DateTime = DateTime.Now
            Dim sSQL As String = ""
            sSQL = "UPDATE TaskSchedule SET "
            sSQL &= " DateLastRunCompleted = " & typConnection.dbcConnector.Date2SQL(datResetTime)
            sSQL &= ", DateLastRunSkipped = " & typConnection.dbcConnector.Date2SQL(datResetTime)
            ' A run counts as unfinished when DateLastRun is set but DateLastRunCompleted is still
            ' NULL.
            sSQL &= " WHERE DateLastRun is not Null "
            sSQL &= " AND DateLastRunCompleted IS NULL "
            sSQL &= " AND TaskType <> " & eTaskType.PauseTaskScheduler
            sSQL &= " AND TaskType <> " & eTaskType.EndTaskScheduler

            ' Instance numbers above 1 match exactly. Instance 0 or 1 covers every row with
            ' SchedulerInstance 0, 1 or lower. For example, iInstance 3 only affects rows with
            ' SchedulerInstance = 3, while iInstance 1 affects rows with 0 and 1.
            If iInstance > 1 Then
                sSQL &= " AND SchedulerInstance = " & iInstance
            Else
                sSQL &= " AND SchedulerInstance <= 1"
            End If

            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch
            ' Any exception just returns False, without reporting through the handler.
            bResult = False
        End Try
        Return bResult
    End Function


    ''' <summary>
    ''' Turns free-typed text into a time on 1900-01-01. It accepts forms such as "7", "7.3",
    ''' "07:30" and "14:45:20". Any part it cannot use is replaced with "00" instead of failing the
    ''' whole entry.
    ''' </summary>
    Public Shared Function TimeToDate(ByVal typConnection As clsConnectionVars, ByVal sTime As String) As Date
        Dim sHours As String
        Dim sMinutes As String
        Dim sSeconds As String
        ' This default, midnight on 1900-01-01, is what comes back when the final CDate throws.
        Dim dReturn As Date = CDate("1900/01/01 00:00:00")

        Try
            ' allows for very defensive coding for invalid user entries.
            sSeconds = ""

            ' A dot is treated as a colon, so "7.30" is read the same as "7:30".
            sTime = sTime.Replace(".", ":")
            Dim colonPosition As Integer

            'hours
            If sTime.Contains(":") Then
                colonPosition = sTime.IndexOf(":")
                sHours = sTime.Substring(0, colonPosition)
                ' A trailing colon, as in "14:", leaves "0" for the remaining parts, which later
                ' become "00".
                If sTime.Length > colonPosition + 1 Then
                    sTime = sTime.Substring(colonPosition + 1)
                Else
                    sTime = "0"
                End If
            Else
                sHours = sTime
                ' A blank entry becomes hour "00" and the rest "0". The result is midnight.
                If sHours.Trim = "" Then sHours = "00"
                sTime = "0"
            End If
            ' Hours are padded on the left, so "7" becomes "07".
            If sHours.Length = 1 Then sHours = "0" & sHours
            If sHours.Length > 2 Then sHours = "00"
            ' These checks compare strings, not numbers. Two-digit values sort like numbers, so
            ' "24" becomes "00", and a leading minus sign sorts below "0", so "-1" also becomes
            ' "00".
            If sHours > "23" Then sHours = "00"
            If sHours < "0" Then sHours = "00" ' this is for when someone thinks they can get away with a decimal.

            'Minutes
            If sTime.Contains(":") Then
                colonPosition = sTime.IndexOf(":")
                sMinutes = sTime.Substring(0, colonPosition)
                If sTime.Length > colonPosition + 1 Then
                    sTime = sTime.Substring(colonPosition + 1)
                Else
                    sTime = "0"
                End If
            Else
                sMinutes = sTime
                If sMinutes.Trim = "" Then sMinutes = "00"
                sTime = "0"
            End If
            ' Minutes are padded on the right. For example, "7.3" becomes hours "07" and minutes
            ' "30", giving 07:30:00, so a single digit after the separator means tens of minutes.
            If sMinutes.Length = 1 Then sMinutes = sMinutes & "0"
            If sMinutes.Length > 2 Then sMinutes = "00"
            ' Minutes above "59" by string comparison reset to "00". Values over two characters
            ' were already reset on the line above.
            If sMinutes > "59" Then sMinutes = "00"
            If sMinutes < "0" Then sMinutes = "00" ' this is for when someone thinks they can get away with a decimal.

            'Seconds
            sSeconds = sTime
            ' Whatever text remains is used as seconds. A single digit is padded on the right,
            ' like minutes, so "5" means 50 seconds; when no seconds were typed, the "0" left
            ' earlier becomes "00".
            If sSeconds.Length = 1 Then sSeconds = sSeconds & "0"

            ' Seconds have no range check. A value such as "75" makes CDate throw, and the handler
            ' path returns the 1900-01-01 midnight default.
            dReturn = CDate("1900/01/01 " & sHours & ":" & sMinutes & ":" & sSeconds)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return dReturn
    End Function

    ''' <summary>
    ''' Normalises typed text to "HH:mm", using the same part-by-part rules as TimeToDate but
    ''' dropping seconds. Blank input or midnight comes back as an empty string.
    ''' </summary>
    Public Shared Function StringToTime(ByVal typConnection As clsConnectionVars, ByVal sTime As String) As String
        Dim dReturn As Date = CDate("1900/01/01 00:00:00")
        Dim sHours As String
        Dim sMinutes As String

        Try
            ' allows for very defensive coding for invalid user entries.

            If IsDate(sTime) Then
                ' Text that already parses as a date or time is first reformatted to 24-hour hours
                ' and minutes. For example, a value the current culture reads as 2:30 PM becomes
                ' "14:30" before the splitting below.
                sTime = Format(CDate(sTime), "HH:mm")
            End If

            sTime = sTime.Replace(".", ":")
            Dim colonPosition As Integer

            'hours
            If sTime.Contains(":") Then
                colonPosition = sTime.IndexOf(":")
                sHours = sTime.Substring(0, colonPosition)
                If sTime.Length > colonPosition + 1 Then
                    sTime = sTime.Substring(colonPosition + 1)
                Else
                    sTime = "0"
                End If
            Else
                sHours = sTime
                sTime = "0"
            End If
            ' Hours are padded on the left, and the string comparisons work as in TimeToDate. For
            ' example, "25" becomes "00", and an empty hour becomes "00" because "" sorts below
            ' "0".
            If sHours.Length = 1 Then sHours = "0" & sHours
            If sHours > "23" Then sHours = "00"
            If sHours < "0" Then sHours = "00" ' this is for when someone thinks they can get away with a decimal.

            'Minutes
            If sTime.Contains(":") Then
                colonPosition = sTime.IndexOf(":")
                sMinutes = sTime.Substring(0, colonPosition)
                If sTime.Length > colonPosition + 1 Then
                    sTime = sTime.Substring(colonPosition + 1)
                Else
                    sTime = "0"
                End If
            Else
                sMinutes = sTime
                sTime = "0"
            End If
            ' Minutes are padded on the right, so "9.3" becomes "09:30".
            If sMinutes.Length = 1 Then sMinutes = sMinutes & "0"
            If sMinutes > "59" Then sMinutes = "00"
            If sMinutes < "0" Then sMinutes = "00" ' this is for when someone thinks they can get away with a decimal.

            sTime = sHours & ":" & sMinutes
            ' Midnight is returned as an empty string, so "0", "00:00" and blank input all come
            ' back empty.
            If sTime = ":00" Or sTime = "00:00" Then sTime = ""

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        ' On an exception, sTime is returned as far as it had been rewritten, after the error is
        ' reported.
        Return sTime
    End Function

End Class
