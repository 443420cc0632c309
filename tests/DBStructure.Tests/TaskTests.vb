''' <summary>
''' The task scheduler's records on the stand-in database: a task run with its exceptions, queued task
''' actions, an imported file's column mappings, a schedule's groups and day/time lines, and the server
''' queue's retries.
''' </summary>
Public Class TaskTests

    <Fact>
    Public Sub TaskRunIsLoggedWithItsExceptions()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Processed starts at 0 so the later update to 1 can be seen in the stored row.
        Dim typHeader As New cls_TaskHeader With {.TaskScheduleID = 5, .ProcessStart = #2026-05-01 02:00#, .ProcessEnd = #2026-05-01 02:05#,
                                                   .FileName = "orders.csv", .Processed = 0, .Exceptions = 1, .Report = "2 lines rejected"}
        ' The exceptions travel in the header's collection, and the query below finds them by
        ' TaskHeaderID, so the insert has to save them under the new header's ID.
        typHeader.TaskExceptions.Add(New cls_TaskException With {.FileLineNo = 3, .Exception = "Unknown product"})
        typHeader.TaskExceptions.Add(New cls_TaskException With {.FileLineNo = 7, .Exception = "No quantity"})

        ' typHeader.ID is used afterwards, so InsertTaskHeader is expected to set it.
        Assert.True(clsTaskHeader.InsertTaskHeader(typHeader, typConnection))
        Dim typRead As cls_TaskHeader = clsTaskHeader.GetTaskHeader(typHeader.ID, typConnection)
        Assert.Equal("orders.csv", typRead.FileName)
        Assert.Equal("2 lines rejected", typRead.Report)
        ' This GetTaskException overload takes a WHERE clause as text, and the filter on
        ' FileLineNo 7 picks the second exception.
        Assert.Equal("No quantity", clsTaskException.GetTaskException(" WHERE [TaskHeaderID] = " & typHeader.ID & " AND [FileLineNo] = 7", typConnection).Exception)

        ' The change is made on the read-back copy and then read again, so the check sees what is
        ' stored rather than the object in memory.
        typRead.Processed = 1
        Assert.True(clsTaskHeader.UpdateTaskHeader(typRead, typConnection))
        Assert.Equal(1, clsTaskHeader.GetTaskHeader(typHeader.ID, typConnection).Processed)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TaskActionIsQueuedAndMarkedProcessed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' EnteredDate is not set here, yet it is expected to be recent after the read, so the
        ' insert supplies it.
        Dim typAction As New cls_TaskActions With {.ReferenceType = ReferenceType.CONSIGNMENT, .ReferenceID = 42, .Notes = "Resend label"}

        Assert.True(clsTaskActions.InsertTaskActions(typAction, typConnection))
        ' Read through the WHERE-text overload here and through the ID overload at the end.
        Dim typRead As cls_TaskActions = clsTaskActions.GetTaskActions(" WHERE [ReferenceID] = 42", typConnection)
        Assert.Equal("Resend label", typRead.Notes)
        Assert.Equal(ReferenceType.CONSIGNMENT, typRead.ReferenceType)
        ' The five-minute window allows for clock differences and run time.
        Assert.True(typRead.EnteredDate > Now.AddMinutes(-5))

        typRead.ProcessedDate = #2026-05-02 08:00#
        Assert.True(clsTaskActions.UpdateTaskActions(typRead, typConnection))
        Assert.Equal(#2026-05-02 08:00#, clsTaskActions.GetTaskActions(typRead.ID, typConnection).ProcessedDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ColumnMappingsOfAnImportedFileAreSavedAndLookedUp()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The columns a task reads: the Param rows' TextField1 is the column's own name.
        Dim dbc = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [TextField1], [NumField2]) VALUES ('IMPORT_COLUMNS', 'ORDER', 'Order No', 1)"))
        ' Identity is taken after each insert to give that column's Param ID.
        Dim lOrderColumnID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [TextField1], [NumField2]) VALUES ('IMPORT_COLUMNS', 'QTY', 'Quantity', 2)"))
        Dim lQtyColumnID As Long = dbc.Identity
        ' Scheduled task 9, principal 3 and format CSV together key the mapping, and every lookup
        ' below passes the same three.
        Dim typHeader As New cls_TaskColumnMappingHeader With {.ScheduledTaskID = 9, .PrincipalID = 3, .FileFormat = "CSV"}
        typHeader.TaskColumnMapping.Add(New cls_TaskColumnMapping With {.ColumnID = lOrderColumnID, .ColumnIn = "PO Number"})
        typHeader.TaskColumnMapping.Add(New cls_TaskColumnMapping With {.ColumnID = lQtyColumnID, .ColumnIn = "Qty"})

        Assert.True(clsTaskColumnMappingHeader.InsertTaskColumnMappingHeader(typHeader, typConnection))
        ' Given the column's own name (its Param TextField1), GetColumnIn returns the heading used
        ' in the file.
        Assert.Equal("PO Number", clsTaskColumnMapping.GetColumnIn(9, 3, "CSV", "Order No", typConnection))
        ' With the extra True, "OrderNo" without its space still finds "Order No".
        Assert.Equal("PO Number", clsTaskColumnMapping.GetColumnIn(9, 3, "CSV", "OrderNo", typConnection, True))
        ' A principal with no mapping gives an empty string.
        Assert.Equal("", clsTaskColumnMapping.GetColumnIn(9, 4, "CSV", "Order No", typConnection))
        Assert.True(clsTaskColumnMappingHeader.IsExist_TaskColumnMapping(9, 3, "CSV", typConnection))
        ' Leaving out the header's own ID finds no other header for the same key.
        Assert.False(clsTaskColumnMappingHeader.IsExist_TaskColumnMapping(9, 3, "CSV", typConnection, typHeader.ID))

        ' Editing the header replaces its mappings.
        Dim typRead As cls_TaskColumnMappingHeader = clsTaskColumnMappingHeader.GetTaskColumnMappingHeader(typHeader.ID, typConnection)
        Assert.Equal("CSV", typRead.FileFormat)
        ' After the update this one mapping alone is expected, so the earlier "PO Number" and
        ' "Qty" rows no longer come back.
        typRead.TaskColumnMapping.Add(New cls_TaskColumnMapping With {.HeaderID = typRead.ID, .ColumnID = lQtyColumnID, .ColumnIn = "Units"})
        Assert.True(clsTaskColumnMappingHeader.UpdateTaskColumnMappingHeader(typRead, typConnection))
        ' Each returned row pairs ColumnOut, the Param's column name, with ColumnIn, the file's
        ' heading.
        Dim dtMappings As DataTable = clsTaskColumnMapping.GetMappingColumnsDataTable(9, 3, "CSV", typConnection)
        Assert.Equal({"Quantity=Units"}, dtMappings.Rows.Cast(Of DataRow).Select(Function(r) r("ColumnOut").ToString & "=" & r("ColumnIn").ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ScheduleGroupsAreSavedWithTheScheduleAndTakenBackFromTheGrid()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDailyID As Long = TestDatabase.AddParam(typConnection, "SCHEDULED_TASK_GROUP", "DAILY", 0)
        Dim lFinanceID As Long = TestDatabase.AddParam(typConnection, "SCHEDULED_TASK_GROUP", "FINANCE", 0)
        ' ReportingGroups starts with one row, pointing at the DAILY parameter.
        Dim typSchedule As New cls_TaskSchedule(typConnection) With {.ScheduleName = "Nightly", .Description = "Nightly run", .Enabled = DBConnector.YesNoType.Yes,
                                                                    .ReportingGroups = {New cls_TaskScheduleGroups With {.ScheduledTaskGroupID = lDailyID}}}

        Assert.True(clsTaskSchedule.SaveTaskSchedule(typSchedule, typConnection, False))
        Dim dtvGroups As DataView = clsTaskScheduleGroups.GetTaskScheduleGroupsDTV(typSchedule.ID, typConnection)
        ' The view shows the group's Param code as GroupCode.
        Assert.Equal({"DAILY"}, dtvGroups.Cast(Of DataRowView).Select(Function(r) r("GroupCode").ToString).ToArray)
        ' The view's ID is the group row's own ID, which differs from ScheduledTaskGroupID, as the
        ' next line checks.
        Dim lGroupRowID As Long = CLng(dtvGroups(0)("ID"))
        Assert.Equal(lDailyID, clsTaskScheduleGroups.GetTaskScheduleGroups(lGroupRowID, typConnection).ScheduledTaskGroupID)

        ' The groups are edited in a grid, a second group added, and saved with the schedule again.
        Dim grdGroups As New ICSGrid.StdGrid
        Dim tsGroups As New System.Windows.Forms.DataGridTableStyle
        tsGroups.GridColumnStyles.Add(New System.Windows.Forms.DataGridTextBoxColumn With {.MappingName = "GroupCode", .HeaderText = "Group"})
        grdGroups.TableStyles.Add(tsGroups)
        ' The grid is bound to the same view, so a row added to the view is seen by the grid.
        grdGroups.DataSource = dtvGroups
        Dim drvNew As DataRowView = dtvGroups.AddNew()
        drvNew("ScheduledTaskGroupID") = lFinanceID
        drvNew("GroupCode") = "FINANCE"
        ' EndEdit commits the new row; until then it stays pending in the view.
        drvNew.EndEdit()
        ' The grid's rows are first copied into typSchedule, and only the save after that writes
        ' them to the database.
        Assert.True(clsTaskScheduleGroups.SaveTaskScheduleGroupsToClass(grdGroups, typSchedule, typConnection))
        Assert.True(clsTaskSchedule.SaveTaskSchedule(typSchedule, typConnection, False))
        ' The codes are sorted before comparing, and DAILY must not appear twice after the second
        ' save.
        Assert.Equal({"DAILY", "FINANCE"}, clsTaskScheduleGroups.GetTaskScheduleGroupsDTV(typSchedule.ID, typConnection).Cast(Of DataRowView).Select(Function(r) r("GroupCode").ToString).OrderBy(Function(s) s).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DayTimeLinesEditedInTheGridLeaveTheBlankRowOut()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typSchedule As New cls_TaskSchedule(typConnection) With {.ScheduleName = "Month end", .Description = "Month end run"}
        typSchedule.TaskFrequency.ScheduleType = eTaskScheduleType.DayOfMonth
        typSchedule.TaskFrequency.TaskScheduleDayTime.Add(New cls_TaskScheduleDayTime With {.SchedDay = 28, .TimeFrom = "08:30"})
        Assert.True(clsTaskSchedule.SaveTaskSchedule(typSchedule, typConnection, False))

        ' The grid shows the lines; the user adds a day and the grid leaves a blank row at the bottom.
        Dim dtvLines As DataView = clsTaskScheduleDayTime.GetTaskScheduleDayTime_DataView(typSchedule.ID, typConnection)
        Dim drvNew As DataRowView = dtvLines.AddNew()
        ' The new line uses 0 for its IDs and action IDs; the schedule's real ID is passed to
        ' Populate_DayTime and to the save below.
        drvNew("ID") = 0
        drvNew("TaskScheduleID") = 0
        drvNew("SchedDay") = 14
        drvNew("DayOfWeek") = 0
        drvNew("TimeFrom") = "06:00"
        drvNew("ShortMonthDayActionID") = 0
        drvNew("WeekendActionID") = 0
        drvNew.EndEdit()
        ' An empty committed row stands for the grid's blank bottom row, and the two lines
        ' expected at the end show it is dropped.
        dtvLines.AddNew().EndEdit()

        ' Rebuilds the line list from the view for a day-of-month schedule, replacing the list
        ' saved earlier.
        typSchedule.TaskFrequency.TaskScheduleDayTime = clsTaskScheduleDayTime.Populate_DayTime(eTaskScheduleType.DayOfMonth, dtvLines, typConnection, typSchedule.ID)
        Assert.True(clsTaskScheduleDayTime.SaveTaskScheduleDayTime(typSchedule.TaskFrequency, typSchedule.ID, typConnection))

        ' Expected sorted by day: the new day 14 line, then the original day 28 line.
        Assert.Equal({"14 06:00", "28 08:30"}, clsTaskScheduleDayTime.GetTaskScheduleDayTime_Lines(typSchedule.ID, typConnection).Select(Function(x) x.SchedDay & " " & x.TimeFrom).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AMonthlyRunSetToRunAfterAWeekendFallsOnAWeekday()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The Param's ID is what each line holds as WeekendActionID.
        Dim lRunAfterID As Long = TestDatabase.AddParam(typConnection, "TASKWEEKENDTYPE", "AFTER", eTaskWeekendType.RunAfter)
        Dim typSchedule As New cls_TaskSchedule(typConnection) With {.ScheduleName = "First week", .Description = "A run on each of the first seven days"}
        typSchedule.TaskFrequency.ScheduleType = eTaskScheduleType.DayOfMonth
        ' Days 1 to 7 of any month cover each weekday once, so two of these lines always fall on a
        ' Saturday or Sunday and must be moved.
        For iDay As Integer = 1 To 7
            typSchedule.TaskFrequency.TaskScheduleDayTime.Add(New cls_TaskScheduleDayTime With {.SchedDay = iDay, .TimeFrom = "07:00", .WeekendActionID = lRunAfterID})
        Next
        Assert.True(clsTaskSchedule.SaveTaskSchedule(typSchedule, typConnection, False))

        ' One next trigger date per line, so a Saturday and a Sunday line may both move onto the
        ' same weekday and the count still stays 7.
        Dim lstRuns As List(Of Date) = clsTaskScheduleDayTime.GetTaskScheduleDayTime_Lines(typSchedule.ID, typConnection).Select(Function(x) clsTaskScheduleDayTime.GetNextTriggerDate(x, typConnection)).ToList

        Assert.Equal(7, lstRuns.Count)
        Assert.DoesNotContain(lstRuns, Function(d) d.DayOfWeek = DayOfWeek.Saturday OrElse d.DayOfWeek = DayOfWeek.Sunday)
        Assert.All(lstRuns, Sub(d) Assert.True(d > Now))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AQueuedDocumentThatFailsIsTriedAgainAndSuspendedAfterTheRetries()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector
        ' Sets the retry limit to 2.
        Assert.True(dbc.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, 'MAX_NUMBER_SERVER_RETRIES', 2)"))
        ' No processor takes a consignment, so each run fails it.
        Assert.True(dbc.ExecSQL("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [UserID], [LogWhen]) VALUES (@Type, 77, 1, GETDATE())",
                                New Hashtable From {{"@Type", CInt(eServerQueueReferenceType.Consignment)}}))
        Dim lQueueID As Long = dbc.Identity
        ' The match needs both the reference type and the ID, so ID 77 under another type is not
        ' found.
        Assert.True(clsServerQueue.IsDocumentInQueue(eServerQueueReferenceType.Consignment, 77, typConnection))
        Assert.False(clsServerQueue.IsDocumentInQueue(eServerQueueReferenceType.CustomerOrder, 77, typConnection))

        ' Limit 2: after two failed runs the attempts reach 2 and the entry is still not
        ' suspended.
        clsServerQueue.ProcessQueue(typConnection)
        clsServerQueue.ProcessQueue(typConnection)
        Dim typEntry As cls_ServerQueue = clsServerQueue.GetServerQueue(lQueueID, typConnection)
        Assert.Equal(2, typEntry.NumberAttempts)
        Assert.Equal(DBConnector.YesNoType.No, typEntry.SuspendedFlag)
        ' The processing flag is expected to be cleared after each run.
        Assert.Equal(DBConnector.YesNoType.No, typEntry.CurrentlyProcessing)

        ' The third run fails and suspends the entry at 3 attempts, and the fourth run leaves that
        ' count at 3.
        clsServerQueue.ProcessQueue(typConnection)
        clsServerQueue.ProcessQueue(typConnection)
        typEntry = clsServerQueue.GetServerQueue(lQueueID, typConnection)
        ' The third failure suspends it, and a suspended entry is no longer tried.
        Assert.Equal(3, typEntry.NumberAttempts)
        Assert.Equal(DBConnector.YesNoType.Yes, typEntry.SuspendedFlag)
        ' A suspended entry still counts as being in the queue.
        Assert.True(clsServerQueue.IsDocumentInQueue(eServerQueueReferenceType.Consignment, 77, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AScheduleReadBackKeepsTheMaxInstancesItWasSavedWith()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typSchedule As New cls_TaskSchedule(typConnection) With {.ScheduleName = "Nightly", .Description = "Nightly run", .Enabled = DBConnector.YesNoType.Yes, .MaxInstances = 3}

        Assert.True(clsTaskSchedule.SaveTaskSchedule(typSchedule, typConnection, False))
        ' Reads the schedule again by ID, so 3 must come from the stored row.
        Assert.Equal(3, clsTaskSchedule.GetTaskSchedule(typSchedule.ID, typConnection).MaxInstances)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
