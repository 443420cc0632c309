''' <summary>
''' The T-SQL that src/ sends and SQL Server runs, on a fresh stand-in database: each construct through the
''' call that sends it, or through the connector where the tables or functions it needs are an area's still
''' to write.
''' </summary>
Public Class StandInTests

    ''' <summary>
    ''' Flattens a table into one comparable string: each row's values go through Convert.ToString
    ''' (DBNull becomes empty text) and are joined by "|", and the rows are joined by ";". For
    ''' example, rows (1, "A") and (2, "B") give "1|A;2|B". Row order is the table's own, so the
    ''' queries checked with it use ORDER BY wherever there is more than one row.
    ''' </summary>
    Private Shared Function Rows(ByVal dtbTable As DataTable) As String
        Dim lstRows As New List(Of String)
        For Each drwRow As DataRow In dtbTable.Rows
            lstRows.Add(String.Join("|", drwRow.ItemArray.Select(Function(o) Convert.ToString(o))))
        Next
        ' A table with no rows gives "", which later asserts use to mean that nothing came back.
        Return String.Join(";", lstRows)
    End Function

    <Fact>
    Public Sub ScalarAndTableFunctionsRunWhereAQueryNamesThem()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The label function reads Code into a variable. When no Param row has the ID, SELECT
        ' @Label = ... assigns nothing and @Label stays NULL, so the function returns 'none'.
        ' Otherwise it returns the prefix followed by the code.
        Assert.True(dbc.ExecSQL("CREATE FUNCTION [dbo].[ParamLabel] (@ParamID INT, @Prefix NVARCHAR(20))" & vbCrLf &
                                "RETURNS NVARCHAR(300)" & vbCrLf &
                                "AS" & vbCrLf &
                                "BEGIN" & vbCrLf &
                                "    DECLARE @Label NVARCHAR(255)" & vbCrLf &
                                "    SELECT @Label = [Code] FROM [Param] WHERE [ID] = @ParamID" & vbCrLf &
                                "    IF @Label IS NULL" & vbCrLf &
                                "        SET @Label = 'none'" & vbCrLf &
                                "    ELSE" & vbCrLf &
                                "        SET @Label = @Prefix + @Label" & vbCrLf &
                                "    RETURN @Label" & vbCrLf &
                                "END"))
        ' An inline table function that returns the Param rows of one Param name whose NumField1
        ' is at least @MinNum. The APPLY queries below feed @MinNum from each outer row.
        Assert.True(dbc.ExecSQL("CREATE FUNCTION dbo.ParamsOf (@Param NVARCHAR(100), @MinNum DECIMAL(18,4))" & vbCrLf &
                                "RETURNS TABLE" & vbCrLf &
                                "AS" & vbCrLf &
                                "RETURN (SELECT [ID], [Code], [NumField1] FROM [Param] WHERE [Param] = @Param AND [NumField1] >= @MinNum)"))
        ' Seeds COLOUR with RED=1 and BLUE=2, and SIZE with S=1, M=2 and L=3. The NumField1 values
        ' drive every filter below, and the returned ID of RED is checked later.
        Dim lRedID As Long = AddParam(typConnection, "COLOUR", "RED", 1)
        AddParam(typConnection, "COLOUR", "BLUE", 2)
        AddParam(typConnection, "SIZE", "S", 1)
        AddParam(typConnection, "SIZE", "M", 2)
        AddParam(typConnection, "SIZE", "L", 3)
        ' One parameter set serves all the queries: @Param picks the colours, @Prefix is the label
        ' prefix and @Sizes picks the outer rows of the APPLY queries.
        Dim hshColours As New Hashtable From {{"@Param", "COLOUR"}, {"@Prefix", "c:"}, {"@Sizes", "SIZE"}}

        ' A scalar function in the select list and in WHERE; its body reads, tests and sets its variables.
        Assert.Equal("c:RED;c:BLUE", Rows(dbc.GetDataTable("SELECT dbo.ParamLabel(P.ID, @Prefix) AS Label FROM [Param] P WHERE P.[Param] = @Param ORDER BY P.ID", hshColours)))
        ' ID 0 matches no Param row, so this shows the function's NULL branch.
        Assert.Equal("none", Rows(dbc.GetDataTable("SELECT dbo.ParamLabel(0, @Prefix)", hshColours)))
        ' Calls the function once per row inside WHERE; only RED's label equals 'c:RED', so the
        ' result is RED's ID alone.
        Assert.Equal(CStr(lRedID), Rows(dbc.GetDataTable("SELECT ID FROM [Param] WHERE dbo.ParamLabel(ID, @Prefix) = 'c:RED'", hshColours)))
        ' A table function in FROM and in JOIN.
        Assert.Equal("BLUE", Rows(dbc.GetDataTable("SELECT C.Code FROM dbo.ParamsOf(@Param, 2) C", hshColours)))
        ' With a minimum of 0 the function returns both colours, and the join's C.NumField1 < 2
        ' leaves only RED (1).
        Assert.Equal("RED", Rows(dbc.GetDataTable("SELECT P.Code FROM [Param] P INNER JOIN dbo.ParamsOf(@Param, 0) AS C ON C.ID = P.ID WHERE C.NumField1 < 2", hshColours)))
        ' APPLY takes the arguments from each row: CROSS drops the rows with none, OUTER keeps them.
        Assert.Equal("S|RED;S|BLUE;M|BLUE", Rows(dbc.GetDataTable("SELECT S.Code AS Size, C.Code FROM [Param] S CROSS APPLY dbo.ParamsOf(@Param, S.NumField1) C WHERE S.[Param] = @Sizes ORDER BY S.ID, C.ID", hshColours)))
        ' Each size is passed as the minimum. S=1 keeps RED and BLUE (2 rows), M=2 keeps BLUE (1
        ' row), and L=3 matches none. OUTER APPLY keeps L with a NULL C.Code, which COUNT(C.Code)
        ' counts as 0. The unqualified [NumField1] can only be S's here, because the function's
        ' columns are not in scope for its own arguments.
        Assert.Equal("S|2;M|1;L|0", Rows(dbc.GetDataTable("SELECT S.Code, COUNT(C.Code) FROM [Param] S OUTER APPLY dbo.ParamsOf(@Param, [NumField1]) AS C WHERE S.[Param] = @Sizes GROUP BY S.ID, S.Code ORDER BY S.ID", hshColours)))
        ' An empty message history means that no call reported an error through the handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProcedureTakesItsArgumentsByPositionOrNameElseTheirDefaults()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The procedure's third parameter defaults to 1. A duplicate Param/Code pair raises a
        ' severity 16 error instead of inserting. Either way, it ends by selecting the number of
        ' rows under @Param.
        Assert.True(dbc.ExecSQL("CREATE PROCEDURE dbo.AddParamRow @Param NVARCHAR(100), @Code NVARCHAR(100), @NumField1 DECIMAL(18,4) = 1" & vbCrLf &
                                "AS" & vbCrLf &
                                "BEGIN" & vbCrLf &
                                "    SET NOCOUNT ON" & vbCrLf &
                                "    IF EXISTS (SELECT 1 FROM [Param] WHERE [Param] = @Param AND [Code] = @Code)" & vbCrLf &
                                "        RAISERROR('%s is there already', 16, 1, @Code)" & vbCrLf &
                                "    ELSE" & vbCrLf &
                                "        INSERT INTO [Param] ([Param], [Code], [NumField1]) VALUES (@Param, @Code, @NumField1)" & vbCrLf &
                                "    SELECT COUNT(*) AS [Rows] FROM [Param] WHERE [Param] = @Param" & vbCrLf &
                                "END"))
        ' The procedure's arguments come from these query parameters, so GRADE/A and GRADE/B are
        ' the codes inserted.
        Dim hshArguments As New Hashtable From {{"@P", "GRADE"}, {"@First", "A"}, {"@Second", "B"}}

        ' Positional call without the dbo. prefix: A is inserted with NumField1 5, and ExecSQL
        ' does not return the procedure's count row.
        Assert.True(dbc.ExecSQL("EXEC AddParamRow @P, @First, 5", hshArguments))
        ' Named arguments are given out of order and @NumField1 is left out, so B takes the
        ' default 1. The count row is now 2 (A and B).
        Assert.Equal("2", Rows(dbc.GetDataTable("EXEC dbo.AddParamRow @Code = @Second, @Param = @P", hshArguments)))
        ' CAST to INT drops the DECIMAL(18,4) places, so the values read 5 and 1 instead of their
        ' four-place forms.
        Assert.Equal("A|5;B|1", Rows(dbc.GetDataTable("SELECT [Code], CAST([NumField1] AS INT) FROM [Param] WHERE [Param] = @P ORDER BY [Code]", hshArguments)))
        ' The body's RAISERROR fails the call; a parameter with no default must be given.
        Assert.False(dbc.ExecSQL("EXECUTE AddParamRow @P, @First", hshArguments))
        ' RAISERROR replaces %s with @Code, so the message names A. This second call for A hits
        ' the duplicate branch, and ExecSQL returns False.
        Assert.Contains("A is there already", dbc.GetErrorException().Message)
        ' Only @Param is given, and @Code has no default, so the call fails before the body runs.
        Assert.False(dbc.ExecSQL("EXEC AddParamRow @P", hshArguments))
        ' The failure message names the missing parameter.
        Assert.Contains("@Code", dbc.GetErrorException().Message)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StatementBuilderThatFailsGivesAnErrorNamingItsMethod()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Building the insert of no plan fails: the statement run is EXEC LogCriticalError 'GetSQL_Insert_FML_BatchCardPlan'.
        Assert.False(clsBatchCardPlan.InsertFML_BatchCardPlan(Nothing, typConnection))
        ' The failure shows in the connector's exception, which carries the name of the
        ' statement-building method.
        Assert.Contains("GetSQL_Insert_FML_BatchCardPlan", typConnection.dbcConnector.GetErrorException().Message)
        ' The same method name also reaches the handler's history, so here a non-empty history is
        ' what is expected.
        Assert.Contains("GetSQL_Insert_FML_BatchCardPlan", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JournalLinesMadeFromDistributionsAreNumberedInTurn()
        ' UPDATE ... SET @LineNo = [JournalLineNo] = @LineNo + 1: the variable and the column are set row by row.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The header's description is what the built journal lines are expected to carry.
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_JournalHeader] ([JournalDescription]) VALUES (@Description)", New Hashtable From {{"@Description", "Month end"}}))
        Dim lHeaderID As Long = dbc.Identity
        ' Every distribution shares location 1, exchange rate 1 and currency 1, so only the
        ' account and amount differ.
        Dim sInsert As String = "INSERT INTO [FMS_DistributionDetail] ([JournalHeaderID], [GL_LocationID], [GL_AccountID], [Amount], [ExchangeRate], [CurrencyID]) VALUES (@HeaderID, 1, @AccountID, @Amount, 1, 1)"
        ' Two distributions post to account 10 (100 and 50) and one posts to account 20 (-150).
        For Each aoLine In {New Object() {10, 100D}, New Object() {10, 50D}, New Object() {20, -150D}}
            Assert.True(dbc.ExecSQL(sInsert, New Hashtable From {{"@HeaderID", lHeaderID}, {"@AccountID", aoLine(0)}, {"@Amount", aoLine(1)}}))
        Next

        ' The method returns statements, not a result. ExecTransaction runs them together,
        ' including the row-by-row UPDATE with @LineNo = [JournalLineNo] = @LineNo + 1.
        Assert.True(dbc.ExecTransaction(clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lHeaderID, typConnection)))

        Dim hshHeader As New Hashtable From {{"@HeaderID", lHeaderID}}
        ' The distributions are summed per account, so account 10 gets 100 + 50 = 150 and account
        ' 20 gets -150. The lines are numbered 1 and 2, and each takes the header's description.
        Assert.Equal("1|10|150|Month end;2|20|-150|Month end", Rows(dbc.GetDataTable("SELECT [JournalLineNo], [GL_AccountID], CAST([Amount] AS INT), [Description] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = @HeaderID ORDER BY [JournalLineNo]", hshHeader)))
        ' Each distribution row points at the journal line of its account.
        Assert.Equal("10|1;10|1;20|2", Rows(dbc.GetDataTable("SELECT DD.[GL_AccountID], JD.[JournalLineNo] FROM [FMS_DistributionDetail] DD INNER JOIN [FMS_JournalDetail] JD ON JD.ID = DD.JournalLineID WHERE DD.[JournalHeaderID] = @HeaderID ORDER BY DD.ID", hshHeader)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardTakesTheStartAndEndOfItsPlans()
        ' UPDATE BC SET BC.ScheduledDate = ... FROM [FML_BatchCard] BC INNER JOIN (SELECT ...) SCHED ON ...: the target is an alias.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' A multi-row insert sets Identity to the last row, B2, and B1's ID is taken as the one
        ' before it.
        Assert.True(dbc.ExecSQL("INSERT INTO [FML_BatchCard] ([BatchNumber]) VALUES ('B1'), ('B2')"))
        Dim lSecondID As Long = dbc.Identity
        Dim lFirstID As Long = lSecondID - 1
        Dim sPlan As String = "INSERT INTO [FML_BatchCardPlan] ([BatchCardID], [BatchDateTime], [DurationHours]) VALUES (@CardID, @At, @Hours)"
        ' Card B1 gets two plans, 2 January 08:00 for 3 hours and 3 January 06:00 for 1.5 hours.
        ' B2 gets one plan, which must stay unused.
        Assert.True(dbc.ExecSQL(sPlan, New Hashtable From {{"@CardID", lFirstID}, {"@At", #1/2/2026 8:00:00 AM#}, {"@Hours", 3}}))
        Assert.True(dbc.ExecSQL(sPlan, New Hashtable From {{"@CardID", lFirstID}, {"@At", #1/3/2026 6:00:00 AM#}, {"@Hours", 1.5}}))
        Assert.True(dbc.ExecSQL(sPlan, New Hashtable From {{"@CardID", lSecondID}, {"@At", #1/4/2026 6:00:00 AM#}, {"@Hours", 2}}))

        ' Only card lFirstID is passed, so only it may take a schedule.
        Assert.True(clsBatchCardPlan.UpdateBatchCardsWithSchedule(typConnection, lFirstID))

        Dim dtbCards As DataTable = dbc.GetDataTable("SELECT [ScheduledDate], [ScheduledEndDate] FROM [FML_BatchCard] ORDER BY [ID]")
        ' The start is the earliest plan start, 2 January 08:00.
        Assert.Equal(#1/2/2026 8:00:00 AM#, CDate(dtbCards.Rows(0)("ScheduledDate")))
        ' The end is the later plan end. The first plan ends at 08:00 + 3 h = 11:00 on 2 January,
        ' and the second at 06:00 + 1.5 h = 07:30 on 3 January, so the end is 3 January 07:30.
        Assert.Equal(#1/3/2026 7:30:00 AM#, CDate(dtbCards.Rows(0)("ScheduledEndDate")))
        ' Only the card asked for.
        Assert.True(IsDBNull(dtbCards.Rows(1)("ScheduledDate")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LocksOfSeveralRecordsAreRemovedTogether()
        ' "... RefTypeID = 31AND ReferenceID IN(...)": SQL Server ends a number where its digits do.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Three locks of reference type 31, for references 5, 6 and 7.
        For Each lReferenceID In {5L, 6L, 7L}
            Assert.True(dbc.ExecSQL("INSERT INTO [RecordLock] ([RefTypeID], [ReferenceID]) VALUES (31, @ReferenceID)", New Hashtable From {{"@ReferenceID", lReferenceID}}))
        Next

        ' References 5 and 7 are passed together, and the built statement runs "31AND" with no
        ' space between the number and the keyword.
        Assert.True(clsRecordLock.UnLockRecords(31, New List(Of Long) From {5, 7}, typConnection))

        ' Only reference 6, which was not in the list, keeps its lock.
        Assert.Equal("6", Rows(dbc.GetDataTable("SELECT [ReferenceID] FROM [RecordLock]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UnavailableDayOfTheMonthIsNotAvailable()
        ' MONTH(DateDayUnavail) and YEAR(DateDayUnavail) pick the month's unavailable days.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' One FML unavailable day in March and one in April. The April day must not reach March's
        ' count, which the MONTH and YEAR filter ensures.
        For Each dteDay In {#3/4/2026#, #4/6/2026#}
            Assert.True(clsUnavailableDates.Insert_UnavailableDates(New cls_UnavailableDates With {.DateDayUnavail = dteDay, .Active = 1, .TypeID = e_UnavailableDateType.FML}, typConnection))
        Next

        ' Year 2026 and month 3 are asked for, with no third argument.
        Dim lstDays As List(Of Date) = clsUnavailableDates.GetAllAvailableDays(2026, 3, Nothing, typConnection, e_UnavailableDateType.FML)

        ' March 2026 has 22 weekdays; the 4th is taken out.
        Assert.Equal(21, lstDays.Count)
        ' The inserted day is missing from the list.
        Assert.DoesNotContain(#3/4/2026#, lstDays)
        ' The next weekday is still available, so only the exact date is removed.
        Assert.Contains(#3/5/2026#, lstDays)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JobNumberTakenOnACloneWhileTheJobsTransactionIsOpen()
        ' The number comes from a cloned connection that writes and commits inside the job's own transaction.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The job's status ID is looked up by its enum value in NumField1.
        Dim lStatusID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('FRAME', 'FRAME')"))
        ' JobNumber is empty, so the insert has to take a number. The dates fall in 2027.
        Dim typJob As New cls_MFG_Job With {.JobNumber = "", .ProductID = dbc.Identity, .Quantity = 1, .OriginalQuantity = 1, .OutstandingQuantity = 1, .StatusID = lStatusID,
                                            .WarehouseID = 3, .FGWarehouseID = 3, .JobDate = #3/1/2027#, .ScheduledStartDate = #3/2/2027#, .ScheduledFinishDate = #3/5/2027#, .DateRequired = #3/6/2027#}
        ' The process and the operation line share ID 7 and BOMNodeID 7, which ties the operation
        ' to the process.
        typJob.Processes = {New cls_MFG_BOMProcess With {.ID = 7, .ProductID = typJob.ProductID, .Quantity = 1, .SortingPosition = 1}}
        typJob.OperationLines = {New cls_MFG_JobOperation With {.OperationNo = 10, .OperationDesc = "Weld", .BOMNodeID = 7, .ProductID = typJob.ProductID, .Quantity = 1}}

        ' The number is taken on a cloned connection that commits on its own while this
        ' connection's transaction is still open.
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))

        ' The first number under the default pattern is J0001. It is written back onto the object
        ' passed in.
        Assert.Equal("J0001", typJob.JobNumber)
        ' CommonNumber keeps the issued number, and its row is committed.
        Assert.Equal("J0001", Rows(dbc.GetDataTable("SELECT [DocNumber] FROM [CommonNumber]")))
        Assert.Equal("J0001", Rows(dbc.GetDataTable("SELECT [JobNumber] FROM [MFG_Job] WHERE [ID] = @ID", New Hashtable From {{"@ID", typJob.ID}})))
        ' After the insert no transaction is left open on the original connection.
        Assert.False(dbc.IsInTransaction())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TableVariableTakesTheOutputOfAnUpdate()
        ' As clsPackageNumber's reservation: DECLARE @t AS TABLE, UPDATE ... OUTPUT INSERTED.Id INTO @t, SELECT from @t
        ' (its WMS_PackageNumber table is warehouse's, still to write); with [Code ] and sys.tables as other files send them.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Two available PACK rows, P1 and P2, both with NumField1 1. The second one's ID is taken
        ' as the first's plus one.
        Dim lFirstID As Long = AddParam(typConnection, "PACK", "P1", 1)
        AddParam(typConnection, "PACK", "P2", 1)
        Dim hshPack As New Hashtable From {{"@Param", "PACK"}}

        ' The text is kept with its own spacing, lower-case keywords, the @mytable/@myTable
        ' spellings and [Code ]. The subquery takes the first row with NumField1 1 by Code, and
        ' the UPDATE sets it to 2 so it cannot be taken again. OUTPUT puts its Id into the table
        ' variable, and the final SELECT returns that.
        Dim sReserve As String = " declare @mytable as TABLE  (Id int)   UPDATE [Param] SET NumField1 = 2   OUTPUT INSERTED.Id into @myTable" &
                                 "  where ID = (Select top 1 ID FROM [Param] WHERE [Param] = @Param AND NumField1 = 1 ORDER BY [Code ] ) Select Id from @mytable"
        ' The first run takes P1.
        Assert.Equal(CStr(lFirstID), Rows(dbc.GetDataTable(sReserve, hshPack)))
        ' P1 is now 2, so the second run takes P2.
        Assert.Equal(CStr(lFirstID + 1), Rows(dbc.GetDataTable(sReserve, hshPack)))
        ' None left: nothing is updated and the table variable comes back empty.
        Assert.Equal("", Rows(dbc.GetDataTable(sReserve, hshPack)))
        ' The catalog join finds which table has a column named NumField13, and only Param does
        ' here.
        Assert.Equal("Param", Rows(dbc.GetDataTable("SELECT t.name FROM sys.tables AS t INNER JOIN sys.columns c ON t.OBJECT_ID = c.OBJECT_ID WHERE c.name = 'NumField13'")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ClientPreferencesListingNamesTheServerAndItsDatabase()
        ' The dialog's Load reads SELECT SERVERPROPERTY('servername') and the connector's SQLIsolation.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Using disposes the form once the label has been read.
        Using frm As New frmClientPreferencesListing(typConnection)
            frm.Mode = ICS_Enums.enumFormOpeningMode.NormalMode
            ' Show runs the form's Load, which fills the label.
            frm.Show()
            ' Find searches nested controls (True), and the label is the first match.
            Dim sLabel As String = frm.Controls.Find("lblSQLIsolationInUse", True)(0).Text
            ' SQLIsolation reads sys.dm_exec_sessions for @@SPID: SQL Server's default, READ COMMITTED, is SQLIsolation_Committed.
            Assert.Equal("DB Server " & Environment.MachineName & ", using SQL Isolation level READ COMMITTED in database " & typConnection.dbcConnector.DatabaseName, sLabel)
        End Using
        ' Load reported nothing (the listing's grid statement, SQL_Statements 'frmClientPreferencesListing', is still to write).
        Assert.DoesNotContain("_Load:", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestWarnsOfDangerousGoodsThatMayNotTravelTogether()
        ' Both checks fill a table variable (DECLARE @t AS TABLE, INSERT INTO @t SELECT ...) and read it in IN (SELECT ... FROM @t).
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Three DG classes, with codes 3, 8 and 6. Their IDs key both the consignment lines and
        ' the matrix.
        Dim lFlammableID As Long = AddParam(typConnection, "DG_CLASS", "3", 0)
        Dim lCorrosiveID As Long = AddParam(typConnection, "DG_CLASS", "8", 0)
        Dim lToxicID As Long = AddParam(typConnection, "DG_CLASS", "6", 0)
        ' Template for consignment lines with a class and a UN number.
        Dim sLine As String = "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [DGClassID], [DGUNIDNumber]) VALUES (@ConsignmentID, @ClassID, @UNID)"
        ' On the manifest: consignment 1, class 3, UN1203. Planned for it: consignment 2, class 8, UN1789.
        Assert.True(dbc.ExecSQL(sLine, New Hashtable From {{"@ConsignmentID", 1}, {"@ClassID", lFlammableID}, {"@UNID", "1203"}}))
        ' Consignment 2 carries class 8, UN1789.
        Assert.True(dbc.ExecSQL(sLine, New Hashtable From {{"@ConsignmentID", 2}, {"@ClassID", lCorrosiveID}, {"@UNID", "1789"}}))
        ' Manifest 5 already carries consignment 1 (class 3, UN1203).
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID]) VALUES (5, 1)"))
        ' A planning row for consignment 2. Its ID is the one proposed for manifest 5.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID]) VALUES (2)"))
        Dim lPlanningID As Long = dbc.Identity
        Dim sMatrix As String = "INSERT INTO [TMS_DGMatrix] ([DGClassID1], [DGClassID2], [DGUNIDNumber1], [DGUNIDNumber2]) VALUES (@Class1, @Class2, @UNID1, @UNID2)"
        ' Class 3 against class 8, and UN1203 against UN1789, both match the pair of consignments
        ' 1 and 2.
        Assert.True(dbc.ExecSQL(sMatrix, New Hashtable From {{"@Class1", lFlammableID}, {"@Class2", lCorrosiveID}, {"@UNID1", "1203"}, {"@UNID2", "1789"}}))
        ' A rule for class 6 and UN2810. No consignment here has either, so this rule must not be
        ' reported.
        Assert.True(dbc.ExecSQL(sMatrix, New Hashtable From {{"@Class1", lFlammableID}, {"@Class2", lToxicID}, {"@UNID1", "1203"}, {"@UNID2", "2810"}}))

        ' The handler answers each question with its default, Yes: the consignment may still go on.
        Assert.True(clsDGMatrix.ValidateAddConsignmentsToManifest(New List(Of Long) From {lPlanningID}, 5, typConnection))

        ' The warnings are read from the handler history, not from the return value.
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory()
        ' The first question lists the clashing class codes, separated by a tab and ended by a new
        ' line.
        Assert.Contains("clsDGMatrix_1: 3" & vbTab & "8" & vbNewLine, sHistory)
        ' The second question lists the clashing UN numbers in the same format.
        Assert.Contains("clsDGMatrix_2: 1203" & vbTab & "1789" & vbNewLine, sHistory)
        ' The unmatched rule's UN number appears in neither question.
        Assert.DoesNotContain("2810", sHistory)
    End Sub

    <Fact>
    Public Sub PickupPutOnAnActiveManifestMovesOnToANewPlanningRow()
        ' The new planning rows' IDs go into a table variable (INSERT ... OUTPUT INSERTED.ID INTO @NewID SELECT ...),
        ' and the manifest line takes its row from it (UPDATE [MTRK] SET ... FROM @NewID AS NewID INNER JOIN ...).
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The parameter IDs of the expected location type and statuses are looked up by their enum
        ' values.
        Dim lDepotLocationID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot, ManageParameters.ReturnTypes.NumField1)
        Dim lPickupID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Pickup, ManageParameters.ReturnTypes.NumField1)
        Dim lProposedID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Proposed, ManageParameters.ReturnTypes.NumField1)
        Dim lPickedUpID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.PickedUp, ManageParameters.ReturnTypes.NumField1)
        Dim lCompletedID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Completed, ManageParameters.ReturnTypes.NumField1)
        ' Manifest M1 runs from depot 2 to depot 4. Depot 4 is where the new planning row is
        ' expected to point.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Manifest] ([ManifestNumber], [FromDepotID], [ToDepotID]) VALUES ('M1', 2, 4)"))
        Dim lManifestID As Long = dbc.Identity
        ' The consignment is not flagged for direct delivery, which keeps its physical status
        ' unchanged below.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [DirectDeliveryFlag]) VALUES ('CN000001', 0)"))
        Dim lConsignmentID As Long = dbc.Identity
        ' The consignment's current planning row is at Pickup status and already has InActualFlag
        ' set.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [StatusID], [InActualFlag]) VALUES (@ConsignmentID, @StatusID, 1)", New Hashtable From {{"@ConsignmentID", lConsignmentID}, {"@StatusID", lPickupID}}))
        Dim lPlanningID As Long = dbc.Identity

        ' The call puts this planning row on the active pickup manifest.
        Assert.True(clsTMS_Manifest.SetConsignmentToActiveManifest(1, lPlanningID, lManifestID, 0, e_ManifestType.Pickup, New clsTrackingParams(typConnection), typConnection))

        Dim dtbPlanning As DataTable = dbc.GetDataTable("SELECT [ID], [StatusID], [LocationReferenceTypeID], [LocationReferenceID], [InProposedFlag], [OutActualFlag] FROM [TMS_ConsignmentPlanning] ORDER BY [ID]")
        ' The old row becomes Completed, with its location cleared and OutActualFlag 1. A new row
        ' with the next ID is Proposed at the depot type, refers to 4 (the manifest's ToDepotID)
        ' and has InProposedFlag 1.
        Assert.Equal(String.Join("|", lPlanningID, lCompletedID, 0, 0, 0, 1) & ";" & String.Join("|", lPlanningID + 1, lProposedID, lDepotLocationID, 4, 1, 0), Rows(dtbPlanning))
        ' The manifest line links the old row as previous and the new row as next, with line
        ' status PickedUp.
        Assert.Equal(String.Join("|", lPlanningID, lPlanningID + 1, lPickedUpID), Rows(dbc.GetDataTable("SELECT [PrevPlanningID], [NextPlanningID], [LineStatusID] FROM [TMS_ManifestLine]")))
        ' UPDATE TMS_Consignment SET ... FROM TMS_ManifestLine AS MTRK INNER JOIN TMS_Consignment ...: the pickup is dated, the status of a consignment not delivered direct stays.
        Assert.Equal("1|0", Rows(dbc.GetDataTable("SELECT CASE WHEN [ActualPickupDate] IS NULL THEN 0 ELSE 1 END, [PhysicalStatusID] FROM [TMS_Consignment]")))
        ' Nothing was reported through the handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LineTakenOffACompletedManifestTakesItsNextPlanningRowAway()
        ' DELETE [TMS_ConsignmentPlanning] FROM [TMS_ManifestLine] AS [ManifestLine] INNER JOIN TMS_ConsignmentPlanning AS Planning ON ...:
        ' the target is the table that the FROM names by an alias.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' One consignment, which owns all three planning rows.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')"))
        Dim lConsignmentID As Long = dbc.Identity
        Dim sPlanning As String = "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [InActualFlag], [OutActualFlag]) VALUES (@ConsignmentID, 1, @Out)"
        Dim lPlanningIDs As New List(Of Long)
        ' The first planning row has OutActualFlag 1, and the other two are still open on the out
        ' side.
        For Each iOut In {1, 0, 0}
            Assert.True(dbc.ExecSQL(sPlanning, New Hashtable From {{"@ConsignmentID", lConsignmentID}, {"@Out", iOut}}))
            lPlanningIDs.Add(dbc.Identity)
        Next
        ' The manifest line runs from the first planning row to the second.
        Dim colLine As New Hashtable From {{"@ConsignmentID", lConsignmentID}, {"@Type", CInt(e_ManifestType.Line_Haul)}, {"@PrevID", lPlanningIDs(0)}, {"@NextID", lPlanningIDs(1)}}
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [ManifestType], [PrevPlanningID], [NextPlanningID]) VALUES (7, @ConsignmentID, @Type, @PrevID, @NextID)", colLine))
        ' Maps the consignment to the manifest line just inserted (Identity is now that line's
        ' ID).
        Dim dicLines As New Dictionary(Of Long, List(Of Long)) From {{lConsignmentID, New List(Of Long) From {dbc.Identity}}}

        ' Removes the line from the completed manifest, which here is manifest 7.
        Assert.True(clsTMS_Manifest.RemoveConsignmentsFromCompletedManifest(dicLines, typConnection, New clsTrackingParams(typConnection)))

        ' The line's next planning row goes; its previous one is open again; the other stays as it was.
        Assert.Equal(lPlanningIDs(0) & "|0;" & lPlanningIDs(2) & "|0", Rows(dbc.GetDataTable("SELECT [ID], [OutActualFlag] FROM [TMS_ConsignmentPlanning] ORDER BY [ID]")))
        ' The manifest line itself is gone too.
        Assert.Equal("", Rows(dbc.GetDataTable("SELECT [ID] FROM [TMS_ManifestLine]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StocktakeLinesAreNumberedInTurnByACursor()
        ' DECLARE Csr CURSOR FOR SELECT ... OPEN Csr FETCH NEXT FROM Csr INTO @LineID WHILE @@FETCH_STATUS = 0 BEGIN ... END CLOSE Csr DEALLOCATE Csr
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Every line starts with LineNo 0, so any number read back was set by the cursor.
        Dim sLine As String = "INSERT INTO [StocktakeLine] ([StocktakeID], [PageNo], [LineNo]) VALUES (@StocktakeID, @PageNo, 0)"
        ' Stocktake 4 gets three lines, on pages 1, 2 and 1 in ID order. Stocktake 5 gets one
        ' line, which must stay untouched.
        For Each aiLine In {New Integer() {4, 1}, New Integer() {5, 1}, New Integer() {4, 2}, New Integer() {4, 1}}
            Assert.True(dbc.ExecSQL(sLine, New Hashtable From {{"@StocktakeID", aiLine(0)}, {"@PageNo", aiLine(1)}}))
        Next
        Dim sLines As String = "SELECT [LineNo] FROM [StocktakeLine] WHERE [StocktakeID] = 4 ORDER BY [ID]"

        ' False numbers all of stocktake 4's lines from 1.
        Assert.True(dbc.ExecTransaction(clsStocktake.GetSQL_UpdateLineNo(4, False, typConnection)))
        ' Read back in ID order, the three lines carry 1, 2 and 3.
        Assert.Equal("1;2;3", Rows(dbc.GetDataTable(sLines)))
        ' The line of the other stocktake still has 0.
        Assert.Equal("0", Rows(dbc.GetDataTable("SELECT [LineNo] FROM [StocktakeLine] WHERE [StocktakeID] = 5")))

        ' Finished products added later (page 999) are numbered on from the last line.
        Assert.True(dbc.ExecSQL(sLine, New Hashtable From {{"@StocktakeID", 4}, {"@PageNo", 999}}))
        Assert.True(dbc.ExecSQL(sLine, New Hashtable From {{"@StocktakeID", 4}, {"@PageNo", 999}}))
        ' True numbers only the page 999 lines, carrying on from the highest existing number 3, so
        ' they get 4 and 5.
        Assert.True(dbc.ExecTransaction(clsStocktake.GetSQL_UpdateLineNo(4, True, typConnection)))
        Assert.Equal("1;2;3;4;5", Rows(dbc.GetDataTable(sLines)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DebtorJournalDistributionLinesAreReadWithTheirAccounts()
        ' GetSQL_FMS_DebtorJournalDist hands its values to GetGLDistributions as parameters.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The account number is what the lines are expected to show as GL_AcctNo.
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_GL_Account] ([GL_AccountNo]) VALUES ('4-1000')"))
        Dim lAccountID As Long = dbc.Identity
        Dim sLine As String = "INSERT INTO [FMS_DebtorJournalDist] ([DebtorJournalID], [GL_AccountID], [Description], [Amount]) VALUES (@JournalID, @AccountID, @Description, @Amount)"
        ' Journal 8's line is the one expected back. Journal 9's line must be filtered out by the
        ' ID passed as a parameter.
        Assert.True(dbc.ExecSQL(sLine, New Hashtable From {{"@JournalID", 8}, {"@AccountID", lAccountID}, {"@Description", "Freight"}, {"@Amount", 40D}}))
        Assert.True(dbc.ExecSQL(sLine, New Hashtable From {{"@JournalID", 9}, {"@AccountID", lAccountID}, {"@Description", "Other journal"}, {"@Amount", 5D}}))

        ' Only the journal object's ID is set, and the remaining arguments are False and Nothing.
        Dim dtvLines As DataView = clsDebtorJournalDistribution.GetGLDistributions(New cls_FMS_DebtorJournal With {.ID = 8}, False, Nothing, typConnection)

        ' One line comes back, with its description, its whole amount and the joined account
        ' number.
        Assert.Equal("Freight|40|4-1000", String.Join(";", dtvLines.Cast(Of DataRowView)().Select(Function(r) r("Description") & "|" & CInt(r("Amount")) & "|" & r("GL_AcctNo"))))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub InvoiceWhoseConsignmentsHaveNoProofOfDeliveryGetsNoAttachments()
        ' ... AND (datalength(CNH.PODImageFilename) > 0 OR PODID > 0): an empty or missing file name counts as none.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Both consignments are on invoice 12. One POD file name is empty and the other is NULL.
        ' DATALENGTH gives 0 for '' and NULL for NULL, and neither passes > 0.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [InvoiceID], [PODImageFilename]) VALUES ('CN000001', 12, ''), ('CN000002', 12, NULL)"))

        ' Starts from an empty attachment list, with the temporary folder as the target path.
        Dim lstAttachments As List(Of Net.Mail.Attachment) = clsEmail_ConsignmentPOD.GetPODInvoiceAttachments(12, Path.GetTempPath(), New List(Of Net.Mail.Attachment), typConnection, 0)

        ' No attachment was added for either consignment.
        Assert.Empty(lstAttachments)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MasterBatchPlansItsCardsParentsBeforeSubBatches()
        ' EXEC FML_MasterBatchGetSubBatches (db/schema.sql): a recursive WITH, then STRING_AGG(...) WITHIN GROUP (ORDER BY [Depth] DESC, [ID]).
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Template for batch cards with a master batch and a parent card. Parent 0 marks a
        ' top-level card.
        Dim sCard As String = "INSERT INTO [FML_BatchCard] ([BatchNumber], [MasterBatchID], [ParentBatchCardID]) VALUES (@Number, @Master, @Parent)"
        ' Two top-level cards, B1 and B2, under master batch 7.
        Assert.True(typConnection.dbcConnector.ExecSQL(sCard, New Hashtable From {{"@Number", "B1"}, {"@Master", 7}, {"@Parent", 0}}))
        Dim lFirstID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL(sCard, New Hashtable From {{"@Number", "B2"}, {"@Master", 7}, {"@Parent", 0}}))
        Dim lSecondID As Long = typConnection.dbcConnector.Identity
        ' The first card's sub batch, made for it under a master batch of its own.
        Assert.True(typConnection.dbcConnector.ExecSQL(sCard, New Hashtable From {{"@Number", "B1-1"}, {"@Master", 8}, {"@Parent", lFirstID}}))
        ' B1-1 hangs under B1 but belongs to master batch 8. It can only be reached through its
        ' parent.
        Dim lSubID As Long = typConnection.dbcConnector.Identity
        ' The method fills this string through its last parameter.
        Dim sIDs As String = ""

        ' Collects the cards of master batch 7 and their sub batches.
        Dim lstBatches As List(Of clsMasterBatchPlanning.clsBatchesToPlan) = clsMasterBatchPlanning.FillListOfAllBatches(7, typConnection, True, sIDs)

        ' The ID string puts the deepest card first, then the depth-1 cards by ID: sub, first,
        ' second.
        Assert.Equal(String.Join(",", lSubID, lFirstID, lSecondID), sIDs)
        ' The list puts the parents first (second card, then first card) and the sub batch last.
        Assert.Equal({lSecondID, lFirstID, lSubID}, lstBatches.Select(Function(b) b.lBatchCardID).ToArray())
        ' The two top-level cards have depth 1, and the sub batch under B1 has depth 2.
        Assert.Equal({1, 1, 2}, lstBatches.Select(Function(b) b.iDepth).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
