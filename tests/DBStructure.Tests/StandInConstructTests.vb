''' <summary>
''' More of the T-SQL that src/ sends and SQL Server runs, on a fresh stand-in database: each construct through
''' the call that sends it.
''' </summary>
Public Class StandInConstructTests

    ''' <summary>
    ''' Inserts a product whose code also serves as its description and returns its new key from
    ''' Identity.
    ''' </summary>
    Private Shared Function SeedProduct(ByVal typConnection As clsConnectionVars, ByVal sCode As String) As Long
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}}))
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub JobIsReadBackWithItsProcessesInTheirOrder()
        ' ... ORDER BY [SortingPosition]: the list's [MFG_JobProcess].[SortingPosition], though the joined BOM process has one too.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Resolves the Scheduled job status through the parameter table instead of assuming a
        ' fixed key.
        Dim lStatusID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lFrame As Long = SeedProduct(typConnection, "FRAME")
        Dim lTube As Long = SeedProduct(typConnection, "TUBE")
        Dim lBolt As Long = SeedProduct(typConnection, "BOLT")
        Dim typJob As New cls_MFG_Job With {.JobNumber = "JOB-1", .ProductID = lFrame, .Quantity = 10, .OriginalQuantity = 10, .OutstandingQuantity = 10, .StatusID = lStatusID,
                                            .WarehouseID = 3, .FGWarehouseID = 3, .JobDate = #3/1/2027#, .ScheduledStartDate = #3/2/2027#, .ScheduledFinishDate = #3/5/2027#, .DateRequired = #3/6/2027#}
        ' The tube is listed before the bolt but has SortingPosition 2 against the bolt's 1, and
        ' the frame's position is left at its default; reading back frame, bolt, tube therefore
        ' shows the order comes from SortingPosition and not from insertion order.
        typJob.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .ProductID = lFrame, .Quantity = 1, .TopLevel = 1},
                            New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .ProductID = lTube, .Quantity = 4, .SortingPosition = 2},
                            New cls_MFG_BOMProcess With {.ID = 3, .ParentID = 1, .ProductID = lBolt, .Quantity = 8, .SortingPosition = 1}}
        ' Operation lines are an empty array, so the job is saved with processes only.
        typJob.OperationLines = {}
        Dim clsJob As New clsMFGJob(typConnection)
        Assert.True(clsJob.InsertMFG_Job(typJob, False, typConnection))

        ' typJob.ID is set by the insert above, and the read goes through the same clsMFGJob
        ' instance.
        Dim typRead As cls_MFG_Job = clsJob.GetMFG_Job(typJob.ID, False, False)

        Assert.Equal({lFrame, lBolt, lTube}, typRead.Processes.Select(Function(p) p.ProductID).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Two sales orders of one customer.</summary>
    Private Shared Sub SeedOrders(ByVal typConnection As clsConnectionVars)
        ' One debtor and two orders, SO0001 and SO0002, both pointing at it; the report tests list
        ' these two numbers.
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D1', 'Acme')"))
        Dim lDebtorID As Long = dbc.Identity
        For Each sOrderNo In {"SO0001", "SO0002"}
            Assert.True(dbc.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [CustomerID]) VALUES (@OrderNo, @CustomerID)", New Hashtable From {{"@OrderNo", sOrderNo}, {"@CustomerID", lDebtorID}}))
        Next
    End Sub

    ''' <summary>A report (with its builder and task schedule) over the sales orders' view listing their numbers.</summary>
    Private Shared Function SeedOrderReport(ByVal typConnection As clsConnectionVars, ByVal sName As String, Optional ByVal typVirtualField As cls_DWZ_Builder_Field = Nothing) As cls_DWZ_Report
        ' The builder reads one view, _ivSales, aliased S, and shows its OrderNo as the first
        ' column, Order; an optional virtual field is appended as a second column.
        Dim typBuilder As New cls_DWZ_Builder With {.Name = sName, .Description = "Sales orders"}
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "_ivSales", .ViewAlias = "S", .ViewOrder = 1, .JoinType = cls_DWZ_Builder_View.eJoinType.None})
        typBuilder.Fields.Add(New cls_DWZ_Builder_Field With {.Name = "OrderNo", .FieldAlias = "Order", .FieldOrder = 1, .IncludeInSearch = DBConnector.YesNoType.Yes})
        If typVirtualField IsNot Nothing Then typBuilder.Fields.Add(typVirtualField)
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        ' The report is tied to its builder through DWZBuilderID and carries a task schedule of
        ' the DataWizardReport type, which the schedule test saves later.
        Dim typReport As New cls_DWZ_Report(typConnection) With {.Name = sName, .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)}
        Assert.True(clsDWZ_Report.InsertDWZReport(typReport, typConnection))
        Return typReport
    End Function

    <Fact>
    Public Sub ReportIsExportedWithAllItsRows()
        ' The builder wraps its query as SELECT TOP 100 PERCENT * FROM (...) AS dt: every row.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        SeedOrders(typConnection)
        Dim typReport As cls_DWZ_Report = SeedOrderReport(typConnection, "Orders")
        Dim stmExport As New IO.MemoryStream
        Dim sAttachmentName As String = ""
        Dim sContentType As String = ""

        ' The report is re-read from the database before export, and the CSV goes into the memory
        ' stream while the attachment name and content type come back through the two string
        ' arguments.
        Assert.True(New clsDWZ_Common(typConnection).BuildExportDocument(clsDWZ_Report.GetDWZReport(typReport.ID, typConnection), eEmailAttachFileType.CSV, stmExport, sAttachmentName, sContentType))

        Dim sText As String = Text.Encoding.UTF8.GetString(stmExport.ToArray())
        ' The bytes are decoded as UTF-8, the byte order mark U+FEFF is trimmed, and the text is
        ' split on line feeds with empty entries dropped: a header row, then one row per order.
        Assert.Equal({"Order", "SO0001", "SO0002"}, sText.TrimStart(ChrW(&HFEFF)).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' The attachment name is the report's name with a .csv extension.
        Assert.Equal("Orders.csv", sAttachmentName)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReportFieldAddsARunningTotalToANumber()
        ' A virtual field x + SUM(...) OVER (...): the + stays SQLite's own, around the whole window aggregate.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        SeedOrders(typConnection)
        ' Each order number has six characters, so the running sum in order-number order gives 100
        ' + 6 = 106 on the first row and 100 + 12 = 112 on the second.
        Dim typRunning As New cls_DWZ_Builder_Field With {.Name = "Running", .FieldAlias = "Running", .FieldOrder = 2, .IsVirtual = DBConnector.YesNoType.Yes,
                                                          .VirtualString = "100 + SUM(LEN([S].[OrderNo])) OVER (ORDER BY [S].[OrderNo])", .SqlDataType = cls_DWZ_Builder_Field.enumSQLDataType.int}
        Dim typReport As cls_DWZ_Report = SeedOrderReport(typConnection, "Orders", typRunning)
        Dim stmExport As New IO.MemoryStream

        ' Literal strings are passed for the name and content type, so those outputs are
        ' discarded.
        Assert.True(New clsDWZ_Common(typConnection).BuildExportDocument(clsDWZ_Report.GetDWZReport(typReport.ID, typConnection), eEmailAttachFileType.CSV, stmExport, "", ""))

        Dim sText As String = Text.Encoding.UTF8.GetString(stmExport.ToArray())
        Assert.Equal({"Order,Running", "SO0001,106", "SO0002,112"}, sText.TrimStart(ChrW(&HFEFF)).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReportTotalsAWholeNumberColumnPastAThousand()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        SeedOrders(typConnection)
        ' Each row is 1000 + 6 = 1006, and the SUM total function adds a last row with an empty
        ' Order column and 1006 + 1006 = 2012.
        Dim typAmount As New cls_DWZ_Builder_Field With {.Name = "Amount", .FieldAlias = "Amount", .FieldOrder = 2, .IsVirtual = DBConnector.YesNoType.Yes,
                                                         .VirtualString = "1000 + LEN([S].[OrderNo])", .SqlDataType = cls_DWZ_Builder_Field.enumSQLDataType.int, .TotalFunction = cls_DWZ_Builder_Field.enumTotalFunction.SUM}
        Dim typReport As cls_DWZ_Report = SeedOrderReport(typConnection, "Orders", typAmount)
        Dim stmExport As New IO.MemoryStream

        Assert.True(New clsDWZ_Common(typConnection).BuildExportDocument(clsDWZ_Report.GetDWZReport(typReport.ID, typConnection), eEmailAttachFileType.CSV, stmExport, "", ""))

        Dim sText As String = Text.Encoding.UTF8.GetString(stmExport.ToArray())
        Assert.Equal({"Order,Amount", "SO0001,1006", "SO0002,1006", ",2012"}, sText.TrimStart(ChrW(&HFEFF)).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ScheduledReportRunsOnceInItsSlot()
        ' The schedule's query: today in style 102 and the slot's time (style 108) as the slot's time, the slot's
        ' time as CONVERT(time, ..., 108) against the time now, and DateLastRun against the slot's text as dates.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        SeedOrders(typConnection)
        Dim typDue As cls_DWZ_Report = SeedOrderReport(typConnection, "Due")
        Dim typRanToday As cls_DWZ_Report = SeedOrderReport(typConnection, "Ran today")
        For Each typReport In {typDue, typRanToday}
            ' The task type is set again before each schedule is saved.
            typReport._TaskSchedule.TaskType = eTaskType.DataWizardReport
            Assert.True(clsTaskSchedule.SaveTaskSchedule(typReport._TaskSchedule, typConnection, False))
        Next
        ' The slot row takes its TaskScheduleID from the schedule whose ReferenceID is the
        ' report's ID, so every report gets a slot on its own schedule.
        Dim sSlot As String = "INSERT INTO [TaskScheduleDayTime] ([TaskScheduleID], [SchedDay], [DayOfWeek], [TimeFrom]) SELECT [ID], 0, @DayOfWeek, @TimeFrom FROM [TaskSchedule] WHERE [ReferenceID] = @ReportID"
        ' Due now, never run; and one that ran today after its midnight slot.
        Assert.True(dbc.ExecSQL(sSlot, New Hashtable From {{"@DayOfWeek", CInt(Now.DayOfWeek)}, {"@TimeFrom", Now.ToString("HH:mm")}, {"@ReportID", typDue.ID}}))
        Assert.True(dbc.ExecSQL(sSlot, New Hashtable From {{"@DayOfWeek", CInt(Now.DayOfWeek)}, {"@TimeFrom", "00:00"}, {"@ReportID", typRanToday.ID}}))
        ' Every schedule is enabled, and because the CASE has no ELSE, DateLastRun is null for all
        ' but the ran-today report, whose run 30 seconds after midnight comes after its 00:00
        ' slot.
        Assert.True(dbc.ExecSQL("UPDATE [TaskSchedule] SET [Enabled] = 1, [DateLastRun] = CASE WHEN [ReferenceID] = @ReportID THEN @RanAt END", New Hashtable From {{"@ReportID", typRanToday.ID}, {"@RanAt", Today.AddSeconds(30)}}))

        ' The Using block disposes the schedule processor once its single pass is done.
        Using clsSchedule As New cls_DWZ_Schedule(typConnection)
            clsSchedule.ProcessDWZSchedule()
        End Using

        ' Each flag becomes 1 when the run-completed or run-skipped date is set and 0 when it is
        ' null.
        Dim sRuns As String = "SELECT CASE WHEN [DateLastRunCompleted] IS NULL THEN 0 ELSE 1 END, CASE WHEN [DateLastRunSkipped] IS NULL THEN 0 ELSE 1 END FROM [TaskSchedule] WHERE [ReferenceID] = @ReportID"
        ' The due report ran and completed without being skipped, while the one that had already
        ' run today was neither run nor skipped.
        Assert.Equal("1|0", String.Join("|", dbc.GetDataTable(sRuns, New Hashtable From {{"@ReportID", typDue.ID}}).Rows(0).ItemArray))
        Assert.Equal("0|0", String.Join("|", dbc.GetDataTable(sRuns, New Hashtable From {{"@ReportID", typRanToday.ID}}).Rows(0).ItemArray))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReportViewIsMadeInTheDatabaseAndRemadeWhenChanged()
        ' InsertDWZ_View looks the view up in sys.objects, then CREATE VIEW; UpdateDWZ_View sends ALTER VIEW.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Customer 4 is not backed by a debtor row; the view only reads the order's columns.
        Assert.True(dbc.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [CustomerID]) VALUES ('SO0001', 4)"))
        Dim typView As New cls_DWZ_View With {.Name = "Orders", .Description = "Orders", .Notes = "Order numbers", .SQL_Statement = "SELECT [OrderNo] FROM [SalesOrder]"}

        ' A view named Orders is created in the database as _ivOrders, the name the queries below
        ' read.
        Assert.True(clsDWZ_View.InsertDWZ_View(typView, typConnection))
        Assert.Equal("SO0001", String.Join("|", dbc.GetDataTable("SELECT * FROM [_ivOrders]").Rows(0).ItemArray))
        typView.SQL_Statement = "SELECT [OrderNo], [CustomerID] FROM [SalesOrder]"
        ' After the update, SELECT * returns the added CustomerID column, so the database view is
        ' rebuilt from the new statement.
        Assert.True(clsDWZ_View.UpdateDWZ_View(typView, typConnection))

        Assert.Equal("SO0001|4", String.Join("|", dbc.GetDataTable("SELECT * FROM [_ivOrders]").Rows(0).ItemArray))
        Assert.True(clsDWZ_View.ViewExists_InDB("_ivOrders", typConnection))
        ' A name with no database view gives False rather than an error.
        Assert.False(clsDWZ_View.ViewExists_InDB("_ivNone", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RenamedReportViewIsMadeUnderItsNewName()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [CustomerID]) VALUES ('SO0001', 4)"))
        Dim typView As New cls_DWZ_View With {.Name = "Orders", .Description = "Orders", .Notes = "Order numbers", .SQL_Statement = "SELECT [OrderNo] FROM [SalesOrder]"}
        Assert.True(clsDWZ_View.InsertDWZ_View(typView, typConnection))
        typView.Name = "OpenOrders"

        ' Updating under a changed name must create _ivOpenOrders and leave no _ivOrders behind.
        Assert.True(clsDWZ_View.UpdateDWZ_View(typView, typConnection))

        Assert.Equal("SO0001", String.Join("|", dbc.GetDataTable("SELECT * FROM [_ivOpenOrders]").Rows(0).ItemArray))
        Assert.False(clsDWZ_View.ViewExists_InDB("_ivOrders", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DatabaseRoutinesAreListedWithTheirKindAndText()
        ' sys.objects joined to sysobjects and syscomments, with OBJECTPROPERTY(so.id, N'IsMSShipped') = 0.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' Without a type filter every kind of routine is listed; the second call passes P to keep
        ' stored procedures only.
        Dim dtbAll As DataTable = clsSQL_Triggers.GetListOfUserDefinedFunctions(typConnection).Tables(0)
        Dim dtbProcedures As DataTable = clsSQL_Triggers.GetListOfUserDefinedFunctions(typConnection, "P").Tables(0)

        ' Single requires exactly one row with this name, and that row's SQLText carries the
        ' procedure's own text.
        Dim drwLog As DataRow = dtbAll.Select("Name = 'LogCriticalError'").Single()
        Assert.Equal("Stored Procedure", drwLog("TypeDesc"))
        Assert.Contains("LogCriticalError", CStr(drwLog("SQLText")))
        Assert.Equal("User Defined Function", dtbAll.Select("Name = 'ConvertFromUTCDate'").Single()("TypeDesc"))
        ' Every row of the filtered set must have type P, and the procedure must still be among
        ' them.
        Assert.All(dtbProcedures.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("P", r("Type")))
        Assert.Contains(dtbProcedures.Rows.Cast(Of DataRow), Function(r) CStr(r("Name")) = "LogCriticalError")
        ' An inactive trigger is only dropped where it is there (IF EXISTS (SELECT * FROM sys.objects ...)).
        Assert.True(clsSQL_Triggers.CreateFunctionInDB(typConnection, New cls_SQL_Triggers With {.Name = "trgNone", .Active = 0}))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ATableFunctionTheDatabaseLacksIsNamedInTheError()
        ' SELECT * FROM dbo.F(...) where db/schema.sql defines no F: the error names it.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' GetDataSet returns Nothing when the statement fails, and the failure is kept on the
        ' connector and read through GetErrorException.
        Assert.Null(typConnection.dbcConnector.GetDataSet("SELECT * FROM dbo.GetNoSuchBreakup(1, @Date)", New Hashtable From {{"@Date", #3/1/2026#}}))
        Assert.Contains("Invalid object name 'dbo.GetNoSuchBreakup'", typConnection.dbcConnector.GetErrorException.Message)
    End Sub

    <Fact>
    Public Sub ReportQueryRunsInsideItsOwnTransactionOfTheBatch()
        ' In clsICSForms.BuildReportFilterQuery's form (clsICSForms.vb:1863-1864; its print needs a form's stored layout):
        ' SET TRANSACTION ISOLATION LEVEL ... BEGIN TRANSACTION query COMMIT TRANSACTION; and a batch's ROLLBACK undoes its own work.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Seeds one GRADE parameter with code A, so the report query below returns exactly one
        ' row.
        TestDatabase.AddParam(typConnection, "GRADE", "A", 1)

        ' The whole batch goes in one call, and its rows come from the SELECT between BEGIN and
        ' COMMIT.
        Dim dtbReport As DataTable = dbc.GetDataTable("SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED" & vbCrLf & "BEGIN TRANSACTION SELECT [Code] FROM [Param] WHERE [Param] = @Param COMMIT TRANSACTION ", New Hashtable From {{"@Param", "GRADE"}})
        ' ExecSQL reports success even though the batch rolls back its own insert of B.
        Assert.True(dbc.ExecSQL("BEGIN TRAN INSERT INTO [Param] ([Param], [Code]) VALUES (@Param, 'B') ROLLBACK TRAN", New Hashtable From {{"@Param", "GRADE"}}))

        Assert.Equal("A", String.Join(";", dtbReport.Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        ' A count of one GRADE row shows that B was undone and only the seeded A remains.
        Assert.Equal(1L, CLng(dbc.GetDataTable("SELECT COUNT(*) FROM [Param] WHERE [Param] = 'GRADE'").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
