' Moves task-schedule day/time lines between the TaskScheduleDayTime table and
' cls_TaskScheduleDayTime objects, and works out when a day-of-month line should next fire. Reads
' go through GetSQL_TaskScheduleDayTime, which joins the Param and Param_ML lookups for codes,
' descriptions and enum numbers; the resulting DataSet is then copied row by row into objects by
' Populate_TaskScheduleDayTime. Writes for a whole schedule go through SaveTaskScheduleDayTime,
' which batches one delete of every line plus one insert per line into a single transaction.
' Populate_DayTime does the reverse of the read path, turning an edited DataView back into
' objects. Errors are passed to chlHandler.Err_Handler and the methods return their initial
' default value rather than throwing; GetNextTriggerDate builds on GetNextTriggerFromDate, which
' applies the short-month rule and then the weekend rule to SchedDay.
Imports CommonLibrary
Imports DBConnector

Public Class clsTaskScheduleDayTime


    ''' <summary>
    ''' Copies row lRow of the first table into a new object; the dataset must carry the column
    ''' aliases produced by GetSQL_TaskScheduleDayTime (DOWCode, DayActionEnum and so on). When the
    ''' dataset is empty or reports an error, the newly constructed object is returned unchanged.
    ''' lRow is converted with CInt, so a value outside Integer range throws and is reported by the
    ''' Catch.
    ''' </summary>
    Public Shared Function Populate_TaskScheduleDayTime(ByVal dtsDataset As DataSet _
                                   , ByVal typConnection As clsConnectionVars _
                                   , Optional ByVal lRow As Long = 0) As cls_TaskScheduleDayTime

        Dim typThis As New cls_TaskScheduleDayTime

        Try

            ' DatasetIsEmpty answers with three states, so a failed query (Error) is kept apart
            ' from a query that simply found no rows (True).
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)

                ' No rows: nothing is copied and the caller receives the freshly constructed
                ' object.
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False

                    ' A row index past the end of the table throws here and ends up in the Catch
                    ' below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))

                        ' CLng of a DBNull throws, so the key and lookup ID columns must be
                        ' non-null; when one fails, the fields already assigned stay filled and
                        ' the partly populated object is still returned.
                        typThis.ID = CLng(.Item("ID"))
                        typThis.TaskScheduleID = CLng(.Item("TaskScheduleID"))

                        typThis.SchedDay = CInt(.Item("SchedDay"))
                        typThis.DayOfWeek = CType(CInt(.Item("DayOfWeek")), DayOfWeek)

                        ' ToString turns a DBNull time into an empty string instead of failing.
                        typThis.TimeFrom = .Item("TimeFrom").ToString
                        typThis.TimeTo = .Item("TimeTo").ToString

                        typThis.ShortMonthDayActionID = CLng(.Item("ShortMonthDayActionID"))
                        typThis.WeekendActionID = CLng(.Item("WeekendActionID"))

                        ' These underscore fields only hold display values from the joined Param
                        ' rows; neither the insert nor the update SQL writes them back.
                        typThis._DOW_Code = .Item("DOWCode").ToString
                        typThis._DOW_Description = .Item("DOWDesc").ToString

                        typThis._DayActionCode = .Item("DayActionCode").ToString
                        typThis._DayActionDesc = .Item("DayActionDesc").ToString
                        typThis._WeekendActionCode = .Item("WeekendActionCode").ToString
                        typThis._WeekendActionDesc = .Item("WeekendActionDesc").ToString

                        ' Val reads the leading number of the text and gives 0 for an empty
                        ' string; together with the ISNULL(...,0) in the query, a missing Param
                        ' row maps to enum value 0.
                        typThis.ValidWeekendAction = CType(Val(.Item("WeekendActionEnum").ToString), eTaskWeekendType)
                        ' ValidDayAction is a property that takes the connection as an argument,
                        ' so it is assigned through that parameterised form.
                        typThis.ValidDayAction(typConnection) = CType(Val(.Item("DayActionEnum").ToString), eShortMonthDayAction)


                    End With

            End Select

        Catch ex As Exception
            ' The error is reported and the partly filled object is still returned below.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

        Return typThis

    End Function

    ''' <summary>
    ''' Builds the UPDATE for one line and runs it, returning the ExecSQL result. When the SQL
    ''' builder fails it returns an EXEC LogCriticalError statement, and that statement is what gets
    ''' executed here.
    ''' </summary>
    Public Shared Function UpdateTaskScheduleDayTime _
        (ByVal typTaskScheduleDayTime As cls_TaskScheduleDayTime _
         , ByVal typConnection As clsConnectionVars) As Boolean

        UpdateTaskScheduleDayTime = False

        Try

            Dim sSql As String = ""

            sSql = GetSQL_Update_TaskScheduleDayTime(typTaskScheduleDayTime, typConnection)

            UpdateTaskScheduleDayTime = typConnection.dbcConnector.ExecSQL(sSql)

            If Not UpdateTaskScheduleDayTime Then typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds and runs an INSERT for one line; the object's ID is not updated with the key of the
    ''' new row.
    ''' </summary>
    Public Shared Function InsertTaskScheduleDayTime _
        (ByVal typTaskScheduleDayTime As cls_TaskScheduleDayTime _
         , ByVal typConnection As clsConnectionVars) As Boolean

        InsertTaskScheduleDayTime = False

        Try

            Dim sSql As String = ""

            sSql = GetSQL_Insert_TaskScheduleDayTime(typTaskScheduleDayTime, typConnection)

            InsertTaskScheduleDayTime = typConnection.dbcConnector.ExecSQL(sSql)

            If Not InsertTaskScheduleDayTime Then typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' The column list and the VALUES list are built in the same order and must stay aligned. ID is
    ''' not supplied, so the new row's key comes from the database side. Example: TaskScheduleID 12,
    ''' SchedDay 15, DayOfWeek Monday gives VALUES ( 12, 15, 1, then the two Str2SQL time values and
    ''' the two action IDs ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_TaskScheduleDayTime _
         (ByVal typTaskScheduleDayTime As cls_TaskScheduleDayTime _
         , ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_TaskScheduleDayTime = ""

        Try

            With typTaskScheduleDayTime

                GetSQL_Insert_TaskScheduleDayTime = " INSERT INTO [TaskScheduleDayTime] "

                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & " ( "
                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & "  [TaskScheduleID] "

                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & ", [SchedDay] "
                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & ", [DayOfWeek] "

                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & ", [TimeFrom] "
                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & ", [TimeTo] "
                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & ", [ShortMonthDayActionID] "
                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & ", [WeekendActionID] "

                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & " ) "

                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & " VALUES "

                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & " ( "

                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & "  " & .TaskScheduleID

                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & ", " & .SchedDay
                ' CInt stores the DayOfWeek enum as its number (Sunday 0 to Saturday 6), which is
                ' what CType turns back into an enum when the row is read.
                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & ", " & CInt(.DayOfWeek)

                ' Only the two time strings go through Str2SQL; the numeric fields are appended as
                ' plain text.
                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & ", " & typConnection.dbcConnector.Str2SQL(.TimeFrom)
                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & ", " & typConnection.dbcConnector.Str2SQL(.TimeTo)
                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & ", " & .ShortMonthDayActionID
                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & ", " & .WeekendActionID


                GetSQL_Insert_TaskScheduleDayTime = GetSQL_Insert_TaskScheduleDayTime & " ) "

            End With

        Catch ex As Exception
            ' On failure the caller receives a call to LogCriticalError with this method's name.
            ' SaveTaskScheduleDayTime would then run that call inside its batch in place of the
            ' insert.
            GetSQL_Insert_TaskScheduleDayTime = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites every stored column of one line, located by ID; the display-only underscore fields
    ''' are not part of the statement.
    ''' </summary>
    Public Shared Function GetSQL_Update_TaskScheduleDayTime _
        (ByVal typTaskScheduleDayTime As cls_TaskScheduleDayTime _
         , ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_TaskScheduleDayTime = ""

        Try

            With typTaskScheduleDayTime

                GetSQL_Update_TaskScheduleDayTime = " UPDATE [TaskScheduleDayTime] "

                GetSQL_Update_TaskScheduleDayTime = GetSQL_Update_TaskScheduleDayTime & " SET "
                GetSQL_Update_TaskScheduleDayTime = GetSQL_Update_TaskScheduleDayTime & "  [TaskScheduleID] = " & .TaskScheduleID

                GetSQL_Update_TaskScheduleDayTime = GetSQL_Update_TaskScheduleDayTime & ", [SchedDay] = " & .SchedDay
                GetSQL_Update_TaskScheduleDayTime = GetSQL_Update_TaskScheduleDayTime & ", [DayOfWeek] = " & CInt(.DayOfWeek)

                GetSQL_Update_TaskScheduleDayTime = GetSQL_Update_TaskScheduleDayTime & ", [TimeFrom] = " & typConnection.dbcConnector.Str2SQL(.TimeFrom)
                GetSQL_Update_TaskScheduleDayTime = GetSQL_Update_TaskScheduleDayTime & ", [TimeTo] = " & typConnection.dbcConnector.Str2SQL(.TimeTo)
                GetSQL_Update_TaskScheduleDayTime = GetSQL_Update_TaskScheduleDayTime & ", [ShortMonthDayActionID] = " & .ShortMonthDayActionID
                GetSQL_Update_TaskScheduleDayTime = GetSQL_Update_TaskScheduleDayTime & ", [WeekendActionID] = " & .WeekendActionID

                GetSQL_Update_TaskScheduleDayTime = GetSQL_Update_TaskScheduleDayTime & " WHERE "

                GetSQL_Update_TaskScheduleDayTime = GetSQL_Update_TaskScheduleDayTime & " [ID] "
                GetSQL_Update_TaskScheduleDayTime = GetSQL_Update_TaskScheduleDayTime & " = "
                GetSQL_Update_TaskScheduleDayTime = GetSQL_Update_TaskScheduleDayTime & .ID

            End With

        Catch ex As Exception
            GetSQL_Update_TaskScheduleDayTime = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Removes a single line by its ID. The overload below takes a Long and is chosen whenever a
    ''' schedule ID is passed instead of an object.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskScheduleDayTime _
        (ByVal typTaskScheduleDayTime As cls_TaskScheduleDayTime _
         , ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_TaskScheduleDayTime = ""

        Try

            GetSQL_Delete_TaskScheduleDayTime = " DELETE [TaskScheduleDayTime] "

            GetSQL_Delete_TaskScheduleDayTime = GetSQL_Delete_TaskScheduleDayTime & " WHERE "

            GetSQL_Delete_TaskScheduleDayTime = GetSQL_Delete_TaskScheduleDayTime & " [ID] = " & typTaskScheduleDayTime.ID

        Catch ex As Exception
            GetSQL_Delete_TaskScheduleDayTime = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Removes every line that belongs to one schedule; SaveTaskScheduleDayTime puts this first in
    ''' its batch so the lines can be written again from scratch.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskScheduleDayTime _
        (ByVal lTaskScheduleID As Long _
         , ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_TaskScheduleDayTime = ""

        Try

            GetSQL_Delete_TaskScheduleDayTime = " DELETE [TaskScheduleDayTime] "

            GetSQL_Delete_TaskScheduleDayTime = GetSQL_Delete_TaskScheduleDayTime & " WHERE [TaskScheduleID] = " & lTaskScheduleID

        Catch ex As Exception
            GetSQL_Delete_TaskScheduleDayTime = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Wraps the joined SELECT in a derived table aliased [TaskScheduleDayTime], so that sCondition
    ''' and the ORDER BY can use output names such as ID, TaskScheduleID or DOWCode without table
    ''' prefixes. sCondition is appended as is, so it must be empty or begin with WHERE, for example
    ''' " WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_TaskScheduleDayTime(ByVal typConnection As clsConnectionVars _
                                                      , Optional sCondition As String = "") As String

        GetSQL_TaskScheduleDayTime = ""

        Try

            GetSQL_TaskScheduleDayTime = " SELECT * FROM ("
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "   SELECT "
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "    TSDT.[ID] "
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , TSDT.[TaskScheduleID] "

            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , TSDT.[SchedDay] "
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , TSDT.[DayOfWeek] "

            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , TSDT.[TimeFrom] "
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , TSDT.[TimeTo] "

            ' ISNULL takes the text from Param_ML for sysInfo.DefaultLanguageID and falls back to
            ' the base Param text when no row exists for that language.
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , ISNULL(PDOW_ML.Code,PDOW.Code) AS DOWCode "
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , ISNULL(PDOW_ML.Description,PDOW.Description ) AS DOWDesc "

            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , TSDT.ShortMonthDayActionID "
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , ISNULL(PDACTION_ML.Code,PDACTION.Code) AS DayActionCode "
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , ISNULL(PDACTION_ML.Description,PDACTION.Description) AS DayActionDesc "
            ' NumField1 of the matched Param row holds the numeric enum value that
            ' Populate_TaskScheduleDayTime converts into eShortMonthDayAction; it is 0 when the
            ' join finds nothing.
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , ISNULL(PDACTION.NumField1,0) AS DayActionEnum "

            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , TSDT.WeekendActionID "
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , ISNULL(WKACTION_ML.Code,WKACTION.Code) AS WeekendActionCode "
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , ISNULL(WKACTION_ML.Description,WKACTION.Description) AS WeekendActionDesc"
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "  , ISNULL(WKACTION.NumField1,0) AS WeekendActionEnum"

            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "   FROM [TaskScheduleDayTime] TSDT "
            ' Day-of-week text is matched on the stored day number (NumField1), whereas the two
            ' action joins below match Param.ID against the stored action IDs.
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "   LEFT JOIN Param PDOW ON PDOW.NumField1 = TSDT.[DayOfWeek] AND PDOW.Param = 'DAYOFWEEK' "
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "   LEFT JOIN Param_ML PDOW_ML ON PDOW_ML.ParamID = PDOW.ID AND PDOW_ML.LanguageID = " & sysInfo.DefaultLanguageID.ToString
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "   LEFT JOIN Param AS PDACTION ON PDACTION.Param = 'SHORT_MONTH_DAY_ACTION' AND PDACTION.ID = TSDT.ShortMonthDayActionID "
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "   LEFT JOIN Param_ML PDACTION_ML ON PDACTION_ML.ParamID = PDACTION.ID AND PDACTION_ML.LanguageID = " & sysInfo.DefaultLanguageID.ToString
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "   LEFT JOIN Param AS WKACTION ON WKACTION.Param = 'TASKWEEKENDTYPE' AND WKACTION.ID = TSDT.WeekendActionID "
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & "   LEFT JOIN Param_ML WKACTION_ML ON WKACTION_ML.ParamID = WKACTION.ID AND WKACTION_ML.LanguageID = " & sysInfo.DefaultLanguageID.ToString
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & " ) AS [TaskScheduleDayTime] "
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & sCondition
            ' The sort applies after sCondition, so list readers receive lines by day number, then
            ' weekday, then start time.
            GetSQL_TaskScheduleDayTime = GetSQL_TaskScheduleDayTime & " ORDER BY SchedDay, DayOfWeek, TimeFrom "

        Catch ex As Exception
            GetSQL_TaskScheduleDayTime = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Delegates to the search-clause overload using a WHERE on ID; when no row matches, a blank
    ''' object comes back.
    ''' </summary>
    Public Shared Function GetTaskScheduleDayTime _
        (ByVal lTaskScheduleDayTimeID As Long _
         , ByVal typConnection As clsConnectionVars) As cls_TaskScheduleDayTime

        GetTaskScheduleDayTime = New cls_TaskScheduleDayTime

        Try

            GetTaskScheduleDayTime = GetTaskScheduleDayTime(" WHERE [ID] = " & lTaskScheduleDayTimeID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Only the first row is used, because Populate_TaskScheduleDayTime is called with its default
    ''' row 0, even when the clause matches several rows.
    ''' </summary>
    Public Shared Function GetTaskScheduleDayTime _
        (ByVal sSearchClause As String _
         , ByVal typConnection As clsConnectionVars) As cls_TaskScheduleDayTime

        GetTaskScheduleDayTime = New cls_TaskScheduleDayTime

        Try

            Dim sSql As String = ""

            sSql = GetSQL_TaskScheduleDayTime(typConnection, sSearchClause)

            Dim Dataset As DataSet = typConnection.dbcConnector.GetDataSet(sSql)

            ' Only the Error state is handled here; the empty case is left to
            ' Populate_TaskScheduleDayTime, which returns a blank object.
            If typConnection.dbcConnector.DatasetIsEmpty(Dataset) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                Exit Function
            End If

            GetTaskScheduleDayTime = Populate_TaskScheduleDayTime(Dataset, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Replaces every line of schedule lTaskScheduleID with the lines in typTaskFrequency, using
    ''' one batch of a delete plus one insert per line. With bWithInTxn True the caller owns the
    ''' transaction: nothing is begun, committed or rolled back here, and only the ExecTransaction
    ''' result is returned.
    ''' </summary>
    Public Shared Function SaveTaskScheduleDayTime _
        (ByVal typTaskFrequency As cls_TaskFrequency _
         , ByVal lTaskScheduleID As Long _
         , ByVal typConnection As clsConnectionVars _
         , Optional ByVal bWithInTxn As Boolean = False) As Boolean

        SaveTaskScheduleDayTime = False

        Try

            Dim sSql As String = ""

            ' A transaction is opened only when the caller is not already inside one; the commit
            ' or rollback further down follows the same flag.
            If Not bWithInTxn Then typConnection.dbcConnector.BeginTransaction()

            'deleting all the scheduleDayTime Line for the current scheduleID
            sSql = GetSQL_Delete_TaskScheduleDayTime(lTaskScheduleID, typConnection) & vbNewLine

            ' The delete is always in the batch, so an empty line collection clears every line of
            ' the schedule.
            If typTaskFrequency.TaskScheduleDayTime.Count > 0 Then

                Dim lstTaskScheduleDayTime As List(Of cls_TaskScheduleDayTime)
                ' Day-of-month schedules are inserted in SchedDay order and day-of-week schedules
                ' in DayOfWeek order; LINQ Order By is stable, so ties keep their original order.
                Select Case typTaskFrequency.ScheduleType
                    Case eTaskScheduleType.IntervalDOMRange, eTaskScheduleType.DayOfMonth
                        lstTaskScheduleDayTime = (From x In typTaskFrequency.TaskScheduleDayTime Order By x.SchedDay).ToList
                    Case eTaskScheduleType.IntervalDOWRange, eTaskScheduleType.DayOfWeek
                        lstTaskScheduleDayTime = (From x In typTaskFrequency.TaskScheduleDayTime Order By x.DayOfWeek).ToList
                    Case Else
                        ' Other schedule types use the caller's own list in its existing order,
                        ' not a copy.
                        lstTaskScheduleDayTime = typTaskFrequency.TaskScheduleDayTime
                End Select

                'add all the schedule day time
                For Each typTaskScheduleDayTime As cls_TaskScheduleDayTime In lstTaskScheduleDayTime

                    With typTaskScheduleDayTime

                        ' The schedule ID is written onto the caller's objects and is still set on
                        ' them after this method returns.
                        .TaskScheduleID = lTaskScheduleID

                        ' Statements are separated by line breaks in one string; two lines, for
                        ' example, give a batch of a delete and two inserts.
                        sSql = sSql & GetSQL_Insert_TaskScheduleDayTime(typTaskScheduleDayTime, typConnection) & vbNewLine

                    End With

                Next

            End If


            SaveTaskScheduleDayTime = typConnection.dbcConnector.ExecTransaction(sSql)


            If Not bWithInTxn Then

                ' A commit is tried only after a successful execution, and a failed commit also
                ' makes the result False, which leads to the rollback below.
                If SaveTaskScheduleDayTime Then SaveTaskScheduleDayTime = _
                    typConnection.dbcConnector.CommitTransaction

                ' Both an execution failure and a commit failure roll back and report the
                ' connector's last error.
                If Not SaveTaskScheduleDayTime Then

                    ' roll back
                    typConnection.dbcConnector.RollbackTransaction()

                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)

                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            ' Any exception makes the result False after it has been reported.
            SaveTaskScheduleDayTime = False
        End Try

    End Function

    ''' <summary>
    ''' Returns a DataView over all lines of one schedule, sorted as in GetSQL_TaskScheduleDayTime;
    ''' on error an empty DataView is returned.
    ''' </summary>
    Public Shared Function GetTaskScheduleDayTime_DataView(ByVal lTaskScheduleID As Long _
      , ByVal typConnection As clsConnectionVars) As DataView

        GetTaskScheduleDayTime_DataView = New DataView

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_TaskScheduleDayTime(typConnection, " WHERE [TaskScheduleID] = " & lTaskScheduleID)

            Dim rstData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(rstData) = TrueFalseErrorType.Error Then

                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                Exit Function

            End If

            gcmlFunction.SetDefault(rstData, "")

            ' The view wraps the first table of the dataset, so edits made through it change that
            ' table directly.
            GetTaskScheduleDayTime_DataView = New DataView(rstData.Tables(0))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Returns one object per line of the schedule, in the query's SchedDay, DayOfWeek, TimeFrom
    ''' order; no rows or an error give an empty list.
    ''' </summary>
    Public Shared Function GetTaskScheduleDayTime_Lines _
        (ByVal lTaskScheduleID As Long _
         , ByVal typConnection As clsConnectionVars) As List(Of cls_TaskScheduleDayTime)

        GetTaskScheduleDayTime_Lines = New List(Of cls_TaskScheduleDayTime)

        Try

            Dim sSql As String = ""

            sSql = GetSQL_TaskScheduleDayTime(typConnection, " WHERE TaskScheduleID = " & lTaskScheduleID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSql)


            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                Exit Function
            End If

            ' Each row is converted through Populate_TaskScheduleDayTime using its index, so every
            ' call checks emptiness again and reads that single row.
            For iCount As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1

                Dim typTaskScheduleDayTime As cls_TaskScheduleDayTime = Populate_TaskScheduleDayTime(dtsDataset, typConnection, iCount)

                GetTaskScheduleDayTime_Lines.Add(typTaskScheduleDayTime)

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Turns an edited DataView back into line objects. Unless bSuppressCleanup is set, blank
    ''' placeholder rows are deleted first; the table's changes are then accepted and every row of
    ''' the underlying table is converted. A positive lTaskScheduleID replaces the schedule ID read
    ''' from each row.
    ''' </summary>
    Public Shared Function Populate_DayTime(ByVal eScheduleType As eTaskScheduleType _
                                            , ByVal dtvDataview As DataView _
                                            , ByVal typConnection As clsConnectionVars _
                                            , Optional ByVal lTaskScheduleID As Long = 0 _
                                            , Optional ByVal bSuppressCleanup As Boolean = False) As List(Of cls_TaskScheduleDayTime)

        Populate_DayTime = New List(Of cls_TaskScheduleDayTime)

        Try

            Dim lstTaskschedule As New List(Of cls_TaskScheduleDayTime)
            Dim typTaskScheduleDayTime As cls_TaskScheduleDayTime
            Dim sRF As String = String.Empty

            ' With no view there is nothing to read, and the empty list from above is returned.
            If dtvDataview Is Nothing Then Exit Function


            If Not bSuppressCleanup Then

                gcmlFunction.SetDefault(dtvDataview.Table.DataSet, "")

                '-- LESSION LEARNED: A grid typically generates a new row at the bottom which is not intended to be committed to
                '-- the database. This empty row can actually be detected and protect against inclusion in the dataset.

                Select Case eScheduleType

                    ' For day-of-month schedules, a row is removed when either condition holds:
                    ' day 0 or an empty start time.
                    Case eTaskScheduleType.DayOfMonth

                        sRF &= " SchedDay = 0 "
                        sRF &= " OR TimeFrom = '' "

                        ' The filter narrows the view to the rows to remove; deleting index 0
                        ' takes that row out of the filtered view, so Count goes down until no
                        ' match is left, and clearing the filter afterwards shows the remaining
                        ' rows again.
                        dtvDataview.RowFilter = sRF
                        While dtvDataview.Count > 0
                            dtvDataview.Delete(0)
                        End While
                        dtvDataview.RowFilter = ""

                    ' For every other type, a row is removed only when all five values are blank
                    ' at the same time. The filter names DowID, so the table needs that column,
                    ' otherwise the filter throws and the Catch returns an empty list.
                    Case Else

                        sRF &= " SchedDay = 0 "
                        sRF &= " AND DowID = 0 "
                        sRF &= " AND DOWCode = '' "

                        sRF &= " AND TimeFrom = '' "
                        sRF &= " AND TimeTo = '' "

                        dtvDataview.RowFilter = sRF
                        While dtvDataview.Count > 0
                            dtvDataview.Delete(0)
                        End While
                        dtvDataview.RowFilter = ""

                End Select

            End If


            ' loop through the grid view, get all the rows
            With dtvDataview

                If IsNothing(.Table) Then Exit Function

                ' AcceptChanges removes the rows marked Deleted from Table.Rows; reading a deleted
                ' row in the loop below would otherwise throw.
                .Table.AcceptChanges()

                ' Rows are read from Table and not from the view, so any filter or sort on the
                ' view is ignored. Populate_TaskScheduleDayTime reads Tables(0) of .Table.DataSet,
                ' so this table must be the first one in its DataSet.
                For iCount As Integer = 0 To .Table.Rows.Count - 1

                    typTaskScheduleDayTime = Populate_TaskScheduleDayTime(.Table.DataSet, typConnection, iCount)

                    With typTaskScheduleDayTime

                        ' Zero or a negative value keeps the TaskScheduleID read from the row.
                        If lTaskScheduleID > 0 Then .TaskScheduleID = lTaskScheduleID

                        lstTaskschedule.Add(typTaskScheduleDayTime)

                    End With

                Next

            End With

            Populate_DayTime = lstTaskschedule

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Next fire time measured from the current moment, moving to a later month when this month's
    ''' occurrence has already gone by; any failure gives the default Date, 1 January 0001.
    ''' </summary>
    Public Shared Function GetNextTriggerDate _
      (ByRef typDOM As cls_TaskScheduleDayTime _
     , ByVal typConnection As clsConnectionVars) As DateTime

        GetNextTriggerDate = New Date

        Try

            GetNextTriggerDate = GetNextTriggerFromDate(Date.Now, typDOM, True, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Starts from the base year and month with day SchedDay. When bIncrementMonthIfBasePassed is
    ''' set, it first works out this month's actual date through a recursive call without the flag
    ''' and moves on a month if that date has passed. Then the short-month rule fixes the day, the
    ''' weekend rule may move it, and finally the TimeFrom hours and minutes are added.
    ''' </summary>
    Private Shared Function GetNextTriggerFromDate _
     (ByVal dtBASEDate As Date _
    , ByRef typDOM As cls_TaskScheduleDayTime _
    , ByVal bIncrementMonthIfBasePassed As Boolean _
    , ByVal typConnection As clsConnectionVars) As DateTime


        GetNextTriggerFromDate = New Date

        Try

            Dim iYear As Integer = dtBASEDate.Year
            Dim iMonth As Integer = dtBASEDate.Month

            Dim iDay As Integer = typDOM.SchedDay

            If bIncrementMonthIfBasePassed Then

                ' Math.Min keeps the day valid for the Date constructor (SchedDay 31 in April
                ' becomes 30), and the inner call without the flag applies the short-month and
                ' weekend rules to get this month's real date.
                Dim dt As Date = GetNextTriggerFromDate(New Date(iYear, iMonth, Math.Min(typDOM.SchedDay, Date.DaysInMonth(iYear, iMonth))), typDOM, False, typConnection)

                ' Example: base 20 May with SchedDay 15, and the 15th a weekday; dt is 15 May, 15
                ' < 20, so the following month is used.
                If dt.Day < dtBASEDate.Day Then   'Scheduled day already passed this month
                    iMonth = dtBASEDate.Month + 1
                ElseIf dt.Day = dtBASEDate.Day Then
                    ' d is built on day 1 only to carry the TimeFrom hours and minutes for the
                    ' time comparison; a base time exactly equal to TimeFrom keeps the current
                    ' month.
                    Dim d As New Date(iYear, iMonth, 1, typDOM.GetTimeFromHours(typConnection), typDOM.GetTimeFromMinutes(typConnection), 0)
                    If dtBASEDate.TimeOfDay > d.TimeOfDay Then   'scheduled time already passed today
                        iMonth = dtBASEDate.Month + 1
                    End If
                End If

                ' Moving past December gives month 13, which becomes January of the following
                ' year.
                If iMonth > 12 Then
                    iMonth = 1
                    iYear += 1
                End If

            End If

            'Make sure it's a real day in the month
            Select Case typDOM.ValidDayAction(typConnection)
                Case eShortMonthDayAction.Skip
                    ' Skip moves forward month by month until the month is long enough: SchedDay
                    ' 31 starting in April gives May, and SchedDay 30 starting in February gives
                    ' March.
                    Do While Date.DaysInMonth(iYear, iMonth) < iDay
                        iMonth += 1
                        If iMonth > 12 Then
                            iMonth = 1
                            iYear += 1
                        End If
                    Loop
                Case eShortMonthDayAction.Undefined, eShortMonthDayAction.LastDay
                    ' Undefined and LastDay cap the day at the month's length, so SchedDay 31 in
                    ' February 2023 becomes 28. When that day is the base date's day and TimeFrom
                    ' has already passed, the next month is used with the original SchedDay.
                    If Date.DaysInMonth(iYear, iMonth) < iDay Then iDay = Date.DaysInMonth(iYear, iMonth) 'Schedule for the last possible day
                    If iDay = dtBASEDate.Day Then 'Scheduled day is today
                        Dim d As New Date(iYear, iMonth, 1, typDOM.GetTimeFromHours(typConnection), typDOM.GetTimeFromMinutes(typConnection), 0)
                        If dtBASEDate.TimeOfDay > d.TimeOfDay Then   'scheduled time already passed today
                            iMonth = dtBASEDate.Month + 1
                            iDay = typDOM.SchedDay
                            If iMonth > 12 Then
                                iMonth = 1
                                iYear += 1
                            End If
                        End If
                    End If
                Case eShortMonthDayAction.SecondLastDay
                    ' SecondLastDay applies only when the month is shorter than SchedDay: SchedDay
                    ' 31 in April gives the 29th, while SchedDay 30 in April stays on the 30th.
                    If Date.DaysInMonth(iYear, iMonth) < iDay Then iDay = Date.DaysInMonth(iYear, iMonth) - 1 'Schedule for the second last possible day
                    If iDay = dtBASEDate.Day Then 'Scheduled day is today
                        Dim d As New Date(iYear, iMonth, 1, typDOM.GetTimeFromHours(typConnection), typDOM.GetTimeFromMinutes(typConnection), 0)
                        If dtBASEDate.TimeOfDay > d.TimeOfDay Then   'scheduled time already passed today
                            iMonth = dtBASEDate.Month + 1
                            iDay = typDOM.SchedDay
                            If iMonth > 12 Then
                                iMonth = 1
                                iYear += 1
                            End If
                        End If
                    End If
                Case eShortMonthDayAction.FirstDayOfNextMonth
                    ' SchedDay 31 in April becomes 1 May, with a December start moving on to
                    ' January of the next year.
                    If Date.DaysInMonth(iYear, iMonth) < iDay Then
                        iDay = 1
                        iMonth += 1
                        If iMonth > 12 Then
                            iMonth = 1
                            iYear += 1
                        End If
                    End If
                Case Else
                    ' Any other action value throws; the Catch reports it and the default Date is
                    ' returned.
                    Throw New Exception("Unmanaged eShortMonthDayAction in " & Reflection.MethodBase.GetCurrentMethod().Name)
            End Select

            ' Weekend means Saturday or Sunday only, as decided by DateIsInWeekend.
            If DateIsInWeekend(iYear, iMonth, iDay, typConnection) Then
                Select Case typDOM.ValidWeekendAction
                    Case eTaskWeekendType.DoNotRun
                        ' DoNotRun starts again one month later from the original SchedDay without
                        ' the passed-date check, repeating until the result is not a weekend;
                        ' AddMonths caps the day at the length of the target month.
                        iDay = typDOM.SchedDay
                        Return GetNextTriggerFromDate(New Date(iYear, iMonth, iDay).AddMonths(1), typDOM, False, typConnection)

                    ' RunAfter moves forward to the next weekday and may cross into the next
                    ' month: Saturday 30 September 2023 becomes Monday 2 October.
                    Case eTaskWeekendType.RunAfter
                        Dim d As New Date(iYear, iMonth, iDay)
                        Do While DateIsInWeekend(d, typConnection)
                            d = d.AddDays(1)
                        Loop
                        iYear = d.Year
                        iMonth = d.Month
                        iDay = d.Day

                    Case eTaskWeekendType.RunAsNormal
                        'Leave as-is

                    Case eTaskWeekendType.RunBefore
                        ' RunBefore moves back to the previous weekday: Saturday 30 September 2023
                        ' becomes Friday 29 September.
                        Dim d As New Date(iYear, iMonth, iDay)
                        Do While DateIsInWeekend(d, typConnection)
                            d = d.AddDays(-1)
                        Loop
                        iYear = d.Year
                        iMonth = d.Month
                        iDay = d.Day

                    ' Saturday moves back to Friday and Sunday moves forward to Monday, even when
                    ' that crosses a month boundary.
                    Case eTaskWeekendType.RunOnClosestWeekDay
                        Dim d As New Date(iYear, iMonth, iDay)
                        If d.DayOfWeek = DayOfWeek.Saturday Then
                            d = d.AddDays(-1)
                        End If
                        If d.DayOfWeek = DayOfWeek.Sunday Then
                            d = d.AddDays(1)
                        End If
                        iYear = d.Year
                        iMonth = d.Month
                        iDay = d.Day

                    ' Like the closest-weekday rule, but the result stays in the month: Saturday 1
                    ' July 2023 becomes Monday 3 July, and Sunday 30 April 2023 becomes Friday 28
                    ' April. Saturday is checked first, so a date moved off Saturday never reaches
                    ' the Sunday branch.
                    Case eTaskWeekendType.RunOnWeekDayInMonth
                        Dim d As New Date(iYear, iMonth, iDay)
                        If d.DayOfWeek = DayOfWeek.Saturday Then
                            If (d.Month = d.AddDays(-1).Month) Then
                                d = d.AddDays(-1)
                            Else
                                d = d.AddDays(2)
                            End If
                        End If
                        If d.DayOfWeek = DayOfWeek.Sunday Then
                            If (d.Month = d.AddDays(1).Month) Then
                                d = d.AddDays(1)
                            Else
                                d = d.AddDays(-2)
                            End If
                        End If
                        iYear = d.Year
                        iMonth = d.Month
                        iDay = d.Day

                    Case Else
                        Throw New Exception("Unmanaged eTaskWeekendType in " & Reflection.MethodBase.GetCurrentMethod().Name)
                End Select
            End If

            ' Seconds are always 0; hours and minutes come from the line's TimeFrom.
            Return New Date(iYear, iMonth, iDay, typDOM.GetTimeFromHours(typConnection), typDOM.GetTimeFromMinutes(typConnection), 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the date from its parts and delegates; parts that form no real date throw, which is
    ''' reported, and False is returned.
    ''' </summary>
    Private Shared Function DateIsInWeekend _
     (ByVal iYear As Integer _
     , ByVal iMonth As Integer _
     , ByVal iDay As Integer _
     , ByVal typConnection As clsConnectionVars) As Boolean

        DateIsInWeekend = False

        Try

            DateIsInWeekend = DateIsInWeekend(New Date(iYear, iMonth, iDay), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Only Saturday and Sunday count as weekend days; no holiday calendar is consulted.
    ''' </summary>
    Private Shared Function DateIsInWeekend _
     (ByVal dtThis As Date _
      , ByVal typConnection As clsConnectionVars) As Boolean

        DateIsInWeekend = False

        Try

            If (dtThis.DayOfWeek = DayOfWeek.Saturday) Or (dtThis.DayOfWeek = DayOfWeek.Sunday) Then DateIsInWeekend = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

End Class
