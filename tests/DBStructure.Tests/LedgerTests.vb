''' <summary>Finance, the general ledger: posting journals into the GL movements, budgets, GL master data; on the stand-in database.</summary>
Public Class LedgerTests

    ''' <summary>Adds a GL location and returns its ID.</summary>
    Friend Shared Function AddLocation(ByVal typConnection As clsConnectionVars, ByVal sCode As String) As Long
        ' The code doubles as the description, and the location is created active.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_Location] ([Code], [Description], [Active]) VALUES (@Code, @Code, 1)", New Hashtable From {{"@Code", sCode}}))
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>Adds an account and its GL account; returns the GL account's ID.</summary>
    Friend Shared Function AddGLAccount(ByVal typConnection As clsConnectionVars, ByVal sAccountNo As String, Optional ByVal lAccountTypeID As Long = 0) As Long
        ' One parameter table serves both inserts, and @AccountID is added to it between them.
        Dim colParameters As New Hashtable From {{"@No", sAccountNo}, {"@TypeID", lAccountTypeID}}
        ' The account number doubles as its name. The account is created as an active detail
        ' account, with type 0 unless the caller passes a GL_ACCOUNT_TYPE ID.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_Account] ([AccountNo], [AccountName], [AccountTypeID], [IsDetailAccount], [Active]) VALUES (@No, @No, @TypeID, 1, 1)", colParameters))
        ' The FMS_Account identity is read here, before the second insert replaces it, and becomes
        ' the GL account's AccountID.
        colParameters.Add("@AccountID", typConnection.dbcConnector.Identity())
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_Account] ([GL_AccountNo], [AccountID], [Active]) VALUES (@No, @AccountID, 1)", colParameters))
        ' The function returns the FMS_GL_Account ID, which is the one that journal lines,
        ' movements and mappings refer to.
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>A GL year 2026 with one open period, March; returns the period's ID.</summary>
    Friend Shared Function AddOpenMarch(ByVal typConnection As clsConnectionVars) As Long
        ' The open status is found by its enum value in NumField1, which gives the Param row ID
        ' that status columns store.
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.OPEN, ManageParameters.ReturnTypes.NumField1)
        ' The year and every ledger status of the period use the same open ID, so the period is
        ' open to journals, debtors and creditors alike.
        Assert.True(clsGL_Year.InsertFMS_GL_Year(New cls_FMS_GL_Year With {.Name = "2026", .StartDate = #1/1/2026#, .EndDate = #12/31/2026#, .NoOfPeriods = 12, .StatusID = lOpenID}, typConnection))
        Dim lYearID As Long = typConnection.dbcConnector.Identity()
        ' Only March is created even though the year declares 12 periods. GLPeriod is written as
        ' year and month in yyyyMM form.
        Dim typPeriod As New cls_FMS_GL_Calendar With {.YearID = lYearID, .GLPeriod = "202603", .PeriodStartDate = #3/1/2026#, .PeriodEndDate = #3/31/2026#,
            .PeriodName = "March", .PeriodShortName = "Mar", .PeriodStatusID = lOpenID, .DebtorsReceiptsStatusID = lOpenID, .DebtorsInvoicingStatusID = lOpenID,
            .CreditorsInvoicesStatusID = lOpenID, .CreditorsPaymentsStatusID = lOpenID, .CreditorStatusID = lOpenID, .DebtorStatusID = lOpenID}
        Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(typPeriod, typConnection))
        ' This returns the calendar row's ID, which journals and movements use as their GL period
        ' ID.
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>
    ''' Saves a general journal of 15 March 2026 moving 250.00 from accrued liabilities (2200) to an expense (6100) at
    ''' location HO, with the parameters and numbers posting it needs; returns it.
    ''' </summary>
    Private Shared Function SaveAccrual(ByVal typConnection As clsConnectionVars, ByRef lPeriodID As Long, ByRef lLocationID As Long, ByRef lExpenseID As Long, ByRef lAccruedID As Long, ByRef lPostedID As Long) As cls_FMS_JournalHeader
        ' Each ByRef argument returns an ID the caller checks later. The period and accounts must
        ' exist before the journal refers to them.
        lPeriodID = AddOpenMarch(typConnection)
        lLocationID = AddLocation(typConnection, "HO")
        lExpenseID = AddGLAccount(typConnection, "6100")
        lAccruedID = AddGLAccount(typConnection, "2200")
        ' The journal type and the posted review status are resolved to Param IDs by their enum
        ' values.
        Dim lGeneralID As Long = clsParamVar.GetID(typConnection, "JOURNAL_TYPE", eJournalType.GeneralJournal, ManageParameters.ReturnTypes.NumField1)
        lPostedID = clsParamVar.GetID(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Posted, ManageParameters.ReturnTypes.NumField1)
        ' The header amount equals the debit side, and the two lines net to zero: +250 to expense
        ' and -250 to accrued.
        Dim typJournal As New cls_FMS_JournalHeader With {.JournalDescription = "Accrual", .JournalTypeID = lGeneralID, .Amount = 250, .GL_PeriodID = lPeriodID, .JournalDate = #3/15/2026#, .Active = DBConnector.YesNoType.Yes}
        typJournal.JournalDetail = {New cls_FMS_JournalDetail With {.JournalLineNo = 1, .GL_AccountID = lExpenseID, .GL_LocationID = lLocationID, .Amount = 250, .Description = "Expense"},
                                    New cls_FMS_JournalDetail With {.JournalLineNo = 2, .GL_AccountID = lAccruedID, .GL_LocationID = lLocationID, .Amount = -250, .Description = "Accrued"}}
        ' SaveJournal fills typJournal.ID, which the tests read later. The message history is
        ' passed as the assertion message so a failure shows its reason.
        Assert.True(clsJournalFunction.SaveJournal(typJournal, Nothing, False, ICS_Enums.enumFormOpeningMode.New_Mode, #3/15/2026#, 0, typConnection), typConnection.chlHandler.GetMessageHistory())
        Return typJournal
    End Function

    <Fact>
    Public Sub PostedJournalIsStampedWithABatchAndMovesTheGL()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID, lLocationID, lExpenseID, lAccruedID, lPostedID As Long
        Dim typJournal As cls_FMS_JournalHeader = SaveAccrual(typConnection, lPeriodID, lLocationID, lExpenseID, lAccruedID, lPostedID)

        ' PostJournal takes a table of journal IDs and numbers. Here the table holds every journal
        ' in the database, which is only this one.
        Dim dtlJournals As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID], [JournalNo] FROM [FMS_JournalHeader]")
        Assert.True(clsJournalPosting.PostJournal(dtlJournals, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(typJournal.ID, typConnection)
        ' Posting sets the review status to posted and stamps the first batch number, B0001.
        Assert.Equal(lPostedID, typRead.ReviewProcessStatusID)
        Assert.Equal("B0001", typRead.BatchNo)
        ' The rows are ordered by amount, so the accrued account's -250 comes first.
        Dim dtaMonthly As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GLAccountID], [GLLocationID], [MTDMovementAmount] FROM [FMS_GL_MonthlyMovement] WHERE [GLPeriodID] = " & lPeriodID & " ORDER BY [MTDMovementAmount]")
        ' There is one monthly row for each account and location the journal touched.
        Assert.Equal(2, dtaMonthly.Rows.Count)
        Assert.Equal(lAccruedID, CLng(dtaMonthly.Rows(0)("GLAccountID")))
        Assert.Equal(-250D, CDec(dtaMonthly.Rows(0)("MTDMovementAmount")))
        ' The expense account's yearly movement carries the same 250.
        Assert.Equal(250D, CDec(typConnection.dbcConnector.GetDataTable("SELECT [YTDMovementAmount] FROM [FMS_GL_YearlyMovement] WHERE [GLAccountID] = " & lExpenseID).Rows(0)(0)))
        ' A posted journal is not posted again: the movements stay as they are.
        Assert.True(clsJournalPosting.PostJournal(dtlJournals, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' A sum is used so that any repost would show: a second posting would make it 500.
        Assert.Equal(250D, CDec(typConnection.dbcConnector.GetDataTable("SELECT SUM([MTDMovementAmount]) FROM [FMS_GL_MonthlyMovement] WHERE [GLAccountID] = " & lExpenseID).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub EnteredJournalIsApprovedByItsReviewerOnlyFromTheStatusItHas()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID, lLocationID, lExpenseID, lAccruedID, lPostedID As Long
        Dim typJournal As cls_FMS_JournalHeader = SaveAccrual(typConnection, lPeriodID, lLocationID, lExpenseID, lAccruedID, lPostedID)
        Dim lApprovedID As Long = clsParamVar.GetID(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Approved, ManageParameters.ReturnTypes.NumField1)
        ' The entered status is read back from the saved journal rather than looked up, so the
        ' test works with whatever status SaveJournal assigned.
        Dim lEnteredID As Long = clsJournalHeader.GetFMS_JournalHeader(typJournal.ID, typConnection).ReviewProcessStatusID

        ' Asked to approve it from posted, a status it doesn't have, nothing changes.
        Assert.True(clsJournalFunction.ApproveJournal(typJournal.ID, lPostedID, typConnection))
        ' ApproveJournal still returns True when the from-status does not match; it just leaves
        ' the status alone.
        Assert.Equal(lEnteredID, clsJournalHeader.GetFMS_JournalHeader(typJournal.ID, typConnection).ReviewProcessStatusID)
        ' With the journal's real current status, the journal moves to approved.
        Assert.True(clsJournalFunction.ApproveJournal(typJournal.ID, lEnteredID, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(typJournal.ID, typConnection)
        Assert.Equal(lApprovedID, typRead.ReviewProcessStatusID)
        ' The approver recorded is the handler's UserID, not a value passed in.
        Assert.Equal(typConnection.chlHandler.UserID, typRead.ApprovedByID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GLLocationsAndCostCentresAreSavedFoundAndTheirCodesTaken()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' No ID is set before the insert. The new ID is then read with MAX(ID), which works
        ' because this is the only location in the fresh database.
        Dim typLocation As New cls_FMS_GL_Location With {.Code = "SYD", .Description = "Sydney"}
        Assert.True(clsGL_Location.InsertFMS_GL_Location(typLocation, typConnection))
        Dim lLocationID As Long = typConnection.dbcConnector.GetDataTable("SELECT MAX([ID]) FROM [FMS_GL_Location]").Rows(0)(0)
        Dim typRead As cls_FMS_GL_Location = clsGL_Location.GetFMS_GL_Location(lLocationID, typConnection)
        Assert.Equal("Sydney", typRead.Description)
        typRead.Description = "Sydney Office"
        Assert.True(clsGL_Location.UpdateFMS_GL_Location(typRead, typConnection))
        ' This overload of GetFMS_GL_Location takes a raw WHERE clause instead of an ID.
        Assert.Equal("Sydney Office", clsGL_Location.GetFMS_GL_Location(" WHERE [Code] = 'SYD'", typConnection).Description)
        ' With ID 0, any location with the code counts as existing. Passing the location's own ID
        ' excludes that row, so saving an edited location does not clash with itself.
        Assert.True(clsGL_Location.IsExistGL_Location("SYD", 0, typConnection))
        Assert.False(clsGL_Location.IsExistGL_Location("SYD", lLocationID, typConnection))

        ' A company with no parent saves its cost centre locally only.
        Dim typCostCentre As New cls_FMS_GL_CostCentre With {.Code = "ADM", .Description = "Administration"}
        ' An empty cls_CompanyParent stands for a company with no parent. The insert fills
        ' typCostCentre.ID, which is used in the read that follows.
        Assert.True(clsGLCostCentre.InsertFMS_GL_CostCentre(typCostCentre, New cls_CompanyParent, typConnection), typConnection.chlHandler.GetMessageHistory())
        Assert.Equal("Administration", clsGLCostCentre.GetFMS_GL_CostCentre(typCostCentre.ID, typConnection).Description)
        Assert.True(clsGLCostCentre.IsExistGL_CostCentre("ADM", 0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ChartOfAccountsIsSavedWithChildrenUnderTheirNewParent()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lstAccounts As New SortedList
        ' In-memory IDs: the child names its parent by the parent's in-memory ID, 1.
        lstAccounts.Add(1, New cls_FMS_Account With {.ID = 1, .AccountNo = "6000", .AccountName = "Expenses", .Position = 1, .Level = 0, ._IsNew = True})
        ' The child's ParentID is 1, the parent's in-memory ID. SaveAccounts has to replace it
        ' with the parent's database ID, and the assertions check that it does.
        lstAccounts.Add(2, New cls_FMS_Account With {.ID = 2, .AccountNo = "6100", .AccountName = "Repairs", .Position = 2, .Level = 1, .ParentID = 1, .IsDetailAccount = DBConnector.YesNoType.Yes, ._IsNew = True})

        Assert.True(clsAccount.SaveAccounts(lstAccounts, New cls_CompanyParent, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typParent As cls_FMS_Account = clsAccount.GetFMS_Account(" WHERE [AccountNo] = '6000'", typConnection)
        Dim typChild As cls_FMS_Account = clsAccount.GetFMS_Account(" WHERE [AccountNo] = '6100'", typConnection)
        Assert.Equal("Repairs", typChild.AccountName)
        Assert.Equal(typParent.ID, typChild.ParentID)
        Assert.Equal(DBConnector.YesNoType.Yes, typChild.IsDetailAccount)
        ' The active chart comes back keyed by position.
        Dim lstChart As SortedList = clsAccount.GetAccounts(typConnection)
        ' Key 2 is the child's Position. The chart is keyed by position, not by ID.
        Assert.Equal("Repairs", CType(lstChart(2), cls_FMS_Account).AccountName)
        ' Deleting the parent deactivates it.
        typParent._IsDeleted = True
        ' Only the parent is passed on the second save. The assertion shows its row is kept and
        ' marked inactive rather than removed.
        Assert.True(clsAccount.SaveAccounts(New SortedList From {{1, typParent}}, New cls_CompanyParent, typConnection))
        Assert.Equal(DBConnector.YesNoType.No, clsAccount.GetFMS_Account(" WHERE [AccountNo] = '6000'", typConnection).Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GLMappingIsSavedWithItsLinesAndASecondSaveReplacesThem()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A location and two GL accounts give the mapping lines something to point at.
        Dim lLocationID As Long = AddLocation(typConnection, "HO")
        Dim lSalesID As Long = AddGLAccount(typConnection, "4000")
        Dim lBankID As Long = AddGLAccount(typConnection, "1000")
        Dim typMapping As New cls_FMS_GLMappingHeader With {.TypeDescription = "Outside ledger", .Notes = "Monthly export"}
        ' Lines are keyed by the internal account number. Extrend_GL_Acct and Extrend_GL_Loc hold
        ' the outside ledger's account and location.
        typMapping.GLMappingDetail.Add("4000", New cls_FMS_GLMappingDetail With {.GL_AccountID = lSalesID, .GL_LocationID = lLocationID, .Extrend_GL_Acct = "SALES-01", .Extrend_GL_Loc = "L1"})
        typMapping.GLMappingDetail.Add("1000", New cls_FMS_GLMappingDetail With {.GL_AccountID = lBankID, .GL_LocationID = lLocationID, .Extrend_GL_Acct = "BANK-01", .Extrend_GL_Loc = "L1"})
        Dim lMappingID As Long

        ' lMappingID comes back from SaveGLMapping filled with the new header's ID.
        Assert.True(clsGLMappingHeader.SaveGLMapping(typMapping, lMappingID, ICS_Enums.enumFormOpeningMode.New_Mode, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.Equal("Outside ledger", clsGLMappingHeader.GetFMS_GL_MappingHeader(lMappingID, typConnection).TypeDescription)
        Dim dvwLines As DataView = clsGLMappingDetail.GetGLMappingDetail_Dataview(lMappingID, typConnection)
        Assert.Equal(2, dvwLines.Count)
        Assert.Equal("BANK-01", dvwLines(0)("Export_GL_AcctNo"))
        Assert.Equal("1000", dvwLines(0)("GL_AcctNo"))
        ' Saving it again with one line leaves that line alone.
        typMapping.ID = lMappingID
        ' With its ID set, the header is saved again in edit mode after the 1000 line is removed
        ' from the collection. A single line remaining shows the stored lines are replaced by the
        ' collection, not merged with it.
        typMapping.GLMappingDetail.Remove("1000")
        Assert.True(clsGLMappingHeader.SaveGLMapping(typMapping, lMappingID, ICS_Enums.enumFormOpeningMode.MODE_EDIT, typConnection))
        Assert.Equal("SALES-01", Assert.Single(clsGLMappingDetail.GetGLMappingDetail_Dataview(lMappingID, typConnection).Cast(Of DataRowView)())("Export_GL_AcctNo"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BudgetOfAnAccountIsSavedWithItsMonthsBesideThePostedMovements()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = AddOpenMarch(typConnection)
        ' The budget is kept per location, account and year, so the year ID is derived from the
        ' period.
        Dim lYearID As Long = clsGL_Calendar.GetGLYearID(lPeriodID, typConnection)
        Dim lLocationID As Long = AddLocation(typConnection, "HO")
        Dim lAccountID As Long = AddGLAccount(typConnection, "6100")
        ' March already holds 250 posted to the account.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsGLMonthlyMovement.GetSQL_Save_MonthlyMovement(New cls_FMS_GL_MonthlyMovement With {.GLLocationID = lLocationID, .GLAccountID = lAccountID, .GLPeriodID = lPeriodID, .MTDMovementAmount = 250}, typConnection)))

        ' GetSQL_Save_MonthlyMovement above only builds the statement, and ExecSQL runs it. No
        ' budget exists yet, so the budget comes back with ID 0, but its first month already
        ' carries the posted 250.
        Dim typBudget As cls_FMS_GL_Budget = clsGLBudget.GetFMS_GL_Budget(lLocationID, lAccountID, lYearID, typConnection)
        Assert.Equal(0L, typBudget.ID)
        Assert.Equal(250.0, typBudget._GLMovements(0).MTDMovementAmount)
        ' Only the first month entry is kept before its budget amount is set and saved.
        typBudget._GLMovements = {typBudget._GLMovements(0)}
        typBudget._GLMovements(0).BudgetAmount = 1000
        Assert.True(clsGLBudget.SaveFMS_GL_Budget(typBudget, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_FMS_GL_Budget = clsGLBudget.GetFMS_GL_Budget(lLocationID, lAccountID, lYearID, typConnection)
        ' After saving, the budget has a database ID. Reading it again returns the new budget
        ' amount next to the unchanged movement.
        Assert.True(typRead.ID > 0)
        Assert.Equal(1000.0, typRead._GLMovements(0).BudgetAmount)
        Assert.Equal(250.0, typRead._GLMovements(0).MTDMovementAmount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PeriodIsReadyToCloseOnlyWhenItsLedgersAreDistributedAndItsJournalsPostedOrReviewed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = AddOpenMarch(typConnection)
        ' The entered and approved review statuses are resolved to Param IDs by their enum values.
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim lApprovedID As Long = clsParamVar.GetID(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Approved, ManageParameters.ReturnTypes.NumField1)
        Dim typPeriod As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(" WHERE [ID] = " & lPeriodID, typConnection)
        ' With no journals and no creditor journals in the period, it may close.
        Assert.True(clsGL_CalendarFunction.IsOKToCloseGLPeriod(typPeriod, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' A journal entered but neither posted nor reviewed holds the period open.
        Dim colParameters As New Hashtable From {{"@PeriodID", lPeriodID}, {"@StatusID", lEnteredID}}
        ' The journal is inserted directly, tied to the period and left in the entered status.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_JournalHeader] ([JournalNo], [FolioNo], [GL_PeriodID], [ReviewProcessStatusID], [Active]) VALUES ('J0001', '', @PeriodID, @StatusID, 1)", colParameters))
        Dim lJournalID As Long = typConnection.dbcConnector.Identity()
        Assert.False(clsGL_CalendarFunction.IsOKToCloseGLPeriod(typPeriod, typConnection))
        ' The unreviewed journal is reported under the message key frmGLPeriodClose_18.
        Assert.Contains("frmGLPeriodClose_18", typConnection.chlHandler.GetMessageHistory())
        ' Moving the journal to approved is enough for the journal check to pass again.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_JournalHeader] SET [ReviewProcessStatusID] = @StatusID WHERE [ID] = @ID", New Hashtable From {{"@StatusID", lApprovedID}, {"@ID", lJournalID}}))
        Assert.True(clsGL_CalendarFunction.IsOKToCloseGLPeriod(typPeriod, typConnection))
        ' A creditor journal updated into the ledger but not yet distributed to the GL holds it open too.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorJournal] ([JournalNo], [GLPeriodID], [JournalUpdated], [IsDistributed]) VALUES ('CJ0001', @PeriodID, 1, 0)", colParameters))
        ' The creditor journal has JournalUpdated 1 but IsDistributed 0. That state blocks
        ' closing, and it is reported under frmGLPeriodClose_13.
        Assert.False(clsGL_CalendarFunction.IsOKToCloseGLPeriod(typPeriod, typConnection))
        Assert.Contains("frmGLPeriodClose_13", typConnection.chlHandler.GetMessageHistory())
        ' A payables check that cannot read the database does not let the period close.
        typConnection.dbcConnector.CloseDatabase()
        ' The payables check on its own must answer False once the database has been closed.
        Assert.False(clsGL_CalendarFunction.IsCreditorsOKToClose(typPeriod, typConnection))
    End Sub

    <Fact>
    Public Sub PeriodFindsThePeriodBeforeItTheSameMonthLastYearAndLastYearsFinalPeriod()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' One open status ID serves both years and all of their periods.
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.OPEN, ManageParameters.ReturnTypes.NumField1)
        ' Periods March and December of 2025, February and March of 2026.
        For Each iYear As Integer In {2025, 2026}
            ' Each year is declared with 12 periods, but only the months listed below are created,
            ' which leaves gaps.
            Assert.True(clsGL_Year.InsertFMS_GL_Year(New cls_FMS_GL_Year With {.Name = CStr(iYear), .StartDate = New Date(iYear, 1, 1), .EndDate = New Date(iYear, 12, 31), .NoOfPeriods = 12, .StatusID = lOpenID}, typConnection))
            Dim lYearID As Long = typConnection.dbcConnector.Identity()
            ' The earlier year gets March and December, and the later year gets February and
            ' March. So each lookup must find one particular period rather than the next row.
            For Each iMonth As Integer In If(iYear = 2025, {3, 12}, {2, 3})
                Dim dteStart As New Date(iYear, iMonth, 1)
                ' The end date is the first of the next month less one day, so each period covers
                ' its whole month.
                Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(New cls_FMS_GL_Calendar With {.YearID = lYearID, .GLPeriod = dteStart.ToString("yyyyMM"), .PeriodStartDate = dteStart, .PeriodEndDate = dteStart.AddMonths(1).AddDays(-1),
                    .PeriodName = dteStart.ToString("MMMM yyyy"), .PeriodShortName = dteStart.ToString("MMM"), .PeriodStatusID = lOpenID}, typConnection))
            Next
        Next
        ' The later year's March is found by its period code through the raw WHERE overload.
        Dim typMarch As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(" WHERE [GLPeriod] = '202603'", typConnection)

        ' The previous period is the month before in the same year, which is the later year's
        ' February.
        Assert.Equal("202602", clsGL_CalendarFunction.GetPreviousPeriod(typMarch, typConnection).GLPeriod)
        ' The last-year period is the same month one year back, which is the earlier year's March.
        Assert.Equal("202503", clsGL_CalendarFunction.GetLastYearPeriod(typMarch, typConnection).GLPeriod)
        ' The last EOY period is the final period held for the prior year, which is its December.
        Assert.Equal("202512", clsGL_CalendarFunction.GetLastEOYPeriod(typMarch, typConnection).GLPeriod)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AccountBalanceAtADateCountsThePostedJournalsUpToThatDay()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID, lLocationID, lExpenseID, lAccruedID, lPostedID As Long
        ' The journal is saved but not posted, and its IDs come back through the ByRef arguments.
        SaveAccrual(typConnection, lPeriodID, lLocationID, lExpenseID, lAccruedID, lPostedID)
        ' The bank account sits on the accrued GL account at HO, so its balance should equal that
        ' account's balance.
        Assert.True(clsBankAccount.InsertFMS_BankAccount(New cls_FMS_BankAccount With {.Code = "CLR", .Description = "Clearing", .GL_AccountID = lAccruedID, .GL_LocationID = lLocationID}, typConnection))
        ' The bank ID is read with MAX(ID), which works because this is the only bank account.
        Dim lBankID As Long = typConnection.dbcConnector.GetDataTable("SELECT MAX([ID]) FROM [FMS_BankAccount]").Rows(0)(0)
        ' Nothing counts before the journal is posted.
        Assert.Equal(0D, clsBankReconciliation.GetAccountBalanceAtDate(#3/31/2026#, 0, 0, lExpenseID, typConnection))
        ' The first balance check above gave 0 because an unposted journal counts for nothing;
        ' posting happens here. The arguments used are the date, a bank ID, a third value that is
        ' 0 in every call, and a GL account ID.
        Assert.True(clsJournalPosting.PostJournal(typConnection.dbcConnector.GetDataTable("SELECT [ID], [JournalNo] FROM [FMS_JournalHeader]"), typConnection))

        ' The journal's own day is included: the balance on its date shows 250, and the day before
        ' shows 0.
        Assert.Equal(250D, clsBankReconciliation.GetAccountBalanceAtDate(#3/15/2026#, 0, 0, lExpenseID, typConnection))
        Assert.Equal(0D, clsBankReconciliation.GetAccountBalanceAtDate(#3/14/2026#, 0, 0, lExpenseID, typConnection))
        ' The credit line shows as a negative balance. When a bank ID is given with GL account 0,
        ' the balance is taken from that bank's GL account at its location.
        Assert.Equal(-250D, clsBankReconciliation.GetAccountBalanceAtDate(#3/31/2026#, 0, 0, lAccruedID, typConnection))
        ' A bank account's balance is its GL account's at its location.
        Assert.Equal(-250D, clsBankReconciliation.GetAccountBalanceAtDate(#3/31/2026#, lBankID, 0, 0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CurrentBalanceOfABalanceSheetAccountAddsTheYearsOpeningBalance()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = AddOpenMarch(typConnection)
        Dim typPeriod As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(" WHERE [ID] = " & lPeriodID, typConnection)
        Dim lLocationID As Long = AddLocation(typConnection, "HO")
        ' Judging by the balances asserted below, GL_ACCOUNT_TYPE NumField1 1 is the balance sheet
        ' type, and type 2 starts each year without its opening balance.
        Dim lBalanceTypeID As Long = clsParamVar.GetID(typConnection, "GL_ACCOUNT_TYPE", 1, ManageParameters.ReturnTypes.NumField1)
        Dim lBankID As Long = AddGLAccount(typConnection, "1000", lBalanceTypeID)
        Dim lSalesID As Long = AddGLAccount(typConnection, "4000", clsParamVar.GetID(typConnection, "GL_ACCOUNT_TYPE", 2, ManageParameters.ReturnTypes.NumField1))
        ' Both open the year at 900 and move 100 in March.
        For Each lAccountID As Long In {lBankID, lSalesID}
            ' The opening balance is written straight into the yearly movement for the period's
            ' year.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_YearlyMovement] ([GLYearID], [GLAccountID], [GLLocationID], [OpeningBalance]) VALUES (@YearID, @AccountID, @LocationID, 900)",
                                                           New Hashtable From {{"@YearID", typPeriod.YearID}, {"@AccountID", lAccountID}, {"@LocationID", lLocationID}}))
            Assert.True(typConnection.dbcConnector.ExecSQL(clsGLMonthlyMovement.GetSQL_Save_MonthlyMovement(New cls_FMS_GL_MonthlyMovement With {.GLAccountID = lAccountID, .GLLocationID = lLocationID, .GLPeriodID = lPeriodID, .MTDMovementAmount = 100}, typConnection)))
        Next

        ' For the balance sheet account, the opening 900 plus March's 100 gives 1000.
        Assert.Equal(1000D, CDec(typConnection.dbcConnector.GetDataTable(clsGLMonthlyMovement.GetSQL_CurrentBalance(lBankID, typPeriod, lLocationID, typConnection)).Rows(0)("AccountBalance")))
        ' For the other type the opening balance is left out, so the balance is March's 100 alone.
        Assert.Equal(100D, CDec(typConnection.dbcConnector.GetDataTable(clsGLMonthlyMovement.GetSQL_CurrentBalance(lSalesID, typPeriod, lLocationID, typConnection)).Rows(0)("AccountBalance")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GLMatrixFindsAndListsTheAccountAndLocationSetForAWarehouse()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLocationID As Long = AddLocation(typConnection, "MEL")
        Dim lStockID As Long = AddGLAccount(typConnection, "1300")
        ' The matrix name and the table type are Param rows. The table type marks the matrix as
        ' keyed by warehouse.
        Dim lMatrixNameID As Long = AddParam(typConnection, "GL_MATRIX_NAME", "STOCK", 1)
        Dim lWarehouseTableID As Long = AddParam(typConnection, "MATRIX_TABLE", "WAREHOUSE", 1)
        Dim typMatrix As New cls_GLMatrix
        With typMatrix.GLMatrix
            .GLMatrixCodeID = lMatrixNameID
            .GLMatrixTableTypeID_1 = lWarehouseTableID
            ' 4 is a warehouse number; the test inserts no warehouse row, only the number stored
            ' in the matrix.
            .GLMatrixTableID_1 = 4
            .GLMatrixDetail = New cls_GLMatrixDetail With {.AccountID = lStockID, .LocationID = lLocationID}
        End With
        ' InsertGLMatrix's return value is passed to CompleteTransaction, and the assertion checks
        ' the combined result.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsGLMatrix.InsertGLMatrix(typMatrix, typConnection)), typConnection.chlHandler.GetMessageHistory())

        ' A search for warehouse 4's entry, whatever its account, location and cost centre.
        Dim typSearch As New cls_GLMatrixHeader With {.GLMatrixCodeID = lMatrixNameID, .GLMatrixTableTypeID_1 = lWarehouseTableID, .GLMatrixTableID_1 = 4}
        ' The -1 values are what make account, location and cost centre match anything, so the
        ' search key is name, table type and warehouse.
        typSearch.GLMatrixDetail = New cls_GLMatrixDetail With {.AccountID = -1, .LocationID = -1, .CostCentreID = -1}
        Dim typFound As cls_GLMatrixHeader = clsGLMatrix.GetGLMatrix(typSearch, typConnection)
        Assert.True(typFound.ID > 0)
        Assert.Equal(lStockID, typFound.GLMatrixDetail.AccountID)
        Assert.Equal(lLocationID, typFound.GLMatrixDetail.LocationID)
        ' Warehouse 5 has no entry.
        typSearch = New cls_GLMatrixHeader With {.GLMatrixCodeID = lMatrixNameID, .GLMatrixTableTypeID_1 = lWarehouseTableID, .GLMatrixTableID_1 = 5}
        typSearch.GLMatrixDetail = New cls_GLMatrixDetail With {.AccountID = -1, .LocationID = -1, .CostCentreID = -1}
        ' With no match, GetGLMatrix returns a header with ID 0 rather than Nothing.
        Assert.Equal(0L, clsGLMatrix.GetGLMatrix(typSearch, typConnection).ID)
        ' The matrix screen lists the names and warehouse 4's entries.
        Assert.Equal("STOCK", CStr(Assert.Single(clsGLMatrix_Listing.GetGLMatrixNameListing(True, typConnection).Tables(0).Rows)("Code")))
        ' The arguments are table type, warehouse 4, matrix name, then -1 and False. Exactly one
        ' entry comes back.
        Dim rowEntry As DataRow = Assert.Single(clsGLMatrix_Listing.GetDetailListing(lWarehouseTableID, 4, lMatrixNameID, -1, False, typConnection).Tables(0).Rows)
        Assert.Equal(lStockID, CLng(rowEntry("AccountID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ChildCompanysAccountIsListedOnceForMappingAndTakenOffAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' 2 and 77 are the child company's own IDs, not rows in this database.
        Dim typMapping As New cls_ChildAccountMapping With {.CompanyChildID = 2, .ChildAccountID = 77, .ChildAccountCode = "6100", .ChildAccountDesc = "Freight"}

        ' The child sends its account; sending it again with a new name renames it in place.
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        ' The connector is passed explicitly, and the saves run inside a transaction that the
        ' caller opens and commits.
        Assert.True(clsChildAccountMapping.SaveChildAccountMappingFromChild(typMapping, typConnection.dbcConnector, typConnection))
        typMapping.ChildAccountDesc = "Freight inwards"
        ' The second save has the same company and child account, so it updates the existing row
        ' and only one row remains.
        Assert.True(clsChildAccountMapping.SaveChildAccountMappingFromChild(typMapping, typConnection.dbcConnector, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())

        Dim typRead As cls_ChildAccountMapping = clsChildAccountMapping.GetChildAccountMapping(" WHERE [CompanyChildID] = 2 AND [ChildAccountID] = 77", typConnection)
        Assert.Equal("Freight inwards", typRead.ChildAccountDesc)
        Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [ChildAccountMapping]").Rows)
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        ' The delete finds the row by that same company and child account pair.
        Assert.True(clsChildAccountMapping.DeleteChildAccountMappingFromChild(typMapping, typConnection.dbcConnector, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())
        Assert.Empty(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [ChildAccountMapping]").Rows)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A March sales journal J0042 (debtors 1200 +250, sales 4000 -250 in location HO), the export settings writing
    ''' GJ_J0042.csv into sFolder, and a mapping of lMappingTypeID's ledger for the accounts in sMappedAccounts; returns the journal's ID.
    ''' clsJournalExport keeps its settings for the process, so they are read again from this database.
    ''' </summary>
    Private Shared Function AddMarchSalesJournal(ByVal typConnection As clsConnectionVars, ByVal sFolder As String, ByVal lMappingTypeID As Long, ByVal ParamArray sMappedAccounts() As String) As Long
        ' clsJournalExport's private shared flag is reset by reflection, so the next Export reads
        ' the settings inserted below instead of any kept from an earlier test.
        GetType(clsJournalExport).GetField("_bInitialised", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, False)
        ' PREFIX and an empty SUFFIX give the file name GJ_ plus the journal number plus .csv,
        ' written into DEFAULT_EXPORT_PATH.
        For Each kvp In New Dictionary(Of String, String) From {{"PREFIX", "GJ_"}, {"SUFFIX", ""}, {"DEFAULT_EXPORT_PATH", sFolder}, {"ICS_SALES", "Sales"}}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('JOURNAL_EXPORT', @Code, @Code, @Text)", New Hashtable From {{"@Code", kvp.Key}, {"@Text", kvp.Value}}))
        Next
        Dim lLocationID As Long = AddLocation(typConnection, "HO")
        ' This maps each account number to its new GL account ID, for use by the mapping and the
        ' journal lines.
        Dim dicAccounts As New Dictionary(Of String, Long) From {{"4000", AddGLAccount(typConnection, "4000")}, {"1200", AddGLAccount(typConnection, "1200")}}
        Dim typMapping As New cls_FMS_GLMappingHeader With {.TypeDescription = "Outside ledger", .GLMappingTypeID = lMappingTypeID}
        For Each sAccount As String In sMappedAccounts
            ' Each mapped account gets location 10- and account SALES or DEBTORS, which appear in
            ' the output joined as 10-SALES and 10-DEBTORS.
            typMapping.GLMappingDetail.Add(sAccount, New cls_FMS_GLMappingDetail With {.GL_AccountID = dicAccounts(sAccount), .GL_LocationID = lLocationID, .Extrend_GL_Acct = If(sAccount = "4000", "SALES", "DEBTORS"), .Extrend_GL_Loc = "10-"})
        Next
        ' The mapping ID is passed as 0 and not kept, because nothing later needs the header's ID.
        Assert.True(clsGLMappingHeader.SaveGLMapping(typMapping, 0, ICS_Enums.enumFormOpeningMode.New_Mode, typConnection))
        ' The journal is inserted directly, bypassing SaveJournal, with no period or review
        ' status.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_JournalHeader] ([JournalNo], [JournalDate], [JournalDescription], [Active]) VALUES ('J0042', '2026-03-31', 'March sales', 1)"))
        Dim lJournalID As Long = typConnection.dbcConnector.Identity()
        ' The lines are debtors +250 and sales -250, so the journal balances.
        For Each objLine In {New With {.No = 1, .Account = dicAccounts("1200"), .Amount = 250D}, New With {.No = 2, .Account = dicAccounts("4000"), .Amount = -250D}}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_JournalDetail] ([JournalHeaderID], [JournalLineNo], [GL_AccountID], [GL_LocationID], [Description], [Amount]) VALUES (@JournalID, @No, @Account, @LocationID, 'March sales', @Amount)",
                                                           New Hashtable From {{"@JournalID", lJournalID}, {"@No", objLine.No}, {"@Account", objLine.Account}, {"@LocationID", lLocationID}, {"@Amount", objLine.Amount}}))
        Next
        Return lJournalID
    End Function

    <Fact>
    Public Sub JournalIsExportedForTheOutsideLedgerInItsMappedAccounts()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A client library with a general ledger is installed globally for this test. The Finally
        ' block clears it so later tests do not see it.
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger}, typConnection)
        Try
            ' The outside ledgers known (GreenTree 1, Great Plains 2); the client keeps its journals in Great Plains, the one it names no other.
            Dim lGreenTreeID As Long = AddParam(typConnection, "GL_MAPPING_TYPE", "GT", 1)
            ' The mapping under the NumField1 2 type is the one the export is expected to use. The
            ' other type's copy of the same accounts must not appear in the output.
            Dim lGreatPlainsID As Long = AddParam(typConnection, "GL_MAPPING_TYPE", "GP", 2)
            ' The folder name is unique and ends with a separator, so sFolder & the file name
            ' forms a path.
            Dim sFolder As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
            Directory.CreateDirectory(sFolder)
            Dim lJournalID As Long = AddMarchSalesJournal(typConnection, sFolder, lGreatPlainsID, "4000", "1200")
            ' A GreenTree mapping of the same accounts is not used for Great Plains.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_MappingHeader] ([GLMappingTypeID], [TypeDescription]) VALUES (@TypeID, 'Other ledger')", New Hashtable From {{"@TypeID", lGreenTreeID}}))
            ' Every existing mapping line is copied under the header just inserted, with account
            ' OTHER and location 20-. Identity still holds that header's ID at this point.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_MappingLines] ([Extrend_GL_Acct], [Extrend_GL_Loc], [GL_LocationID], [GL_AccountID], [GL_MappingHeaderID]) SELECT 'OTHER', '20-', [GL_LocationID], [GL_AccountID], @HeaderID FROM [FMS_GL_MappingLines]", New Hashtable From {{"@HeaderID", typConnection.dbcConnector.Identity()}}))

            Assert.True(clsJournalExport.Export(lJournalID, typConnection))

            ' A heading, then a line a journal line in the outside ledger's location and account.
            Dim sLines() As String = File.ReadAllLines(sFolder & "GJ_J0042.csv").Where(Function(l) l <> "").ToArray()
            ' Blank lines were removed before counting: one heading plus one line per journal
            ' line.
            Assert.Equal(3, sLines.Length)
            Assert.StartsWith("Account,Date,Reference,", sLines(0))
            ' The account field is location then account, the date is quoted, and a separate
            ' column names the side, here debit for +250.
            Assert.StartsWith("10-DEBTORS,""31/03/2026"",", sLines(1))
            Assert.Contains(",Debit,", sLines(1))
            ' The -250 sales line is marked as a credit.
            Assert.StartsWith("10-SALES,""31/03/2026"",", sLines(2))
            Assert.Contains(",Credit,", sLines(2))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Initialising with Nothing undoes the client library installed at the start.
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

    <Fact>
    Public Sub JournalIsExportedForTheOtherOutsideLedgerOnlyOnceEveryLineIsMapped()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The client names the GreenTree ledger (GL_MAPPING_TYPE NumField1 1) in its sales journal export preference.
        Dim lGreenTreeID As Long = AddParam(typConnection, "GL_MAPPING_TYPE", "GT", 1)
        ' The group is found by its code in CLIENT_PREFERENCES_GROUPNAME. Its ID and the mapping
        ' type ID fill the preference row.
        Dim colParameters As New Hashtable From {{"@GroupID", clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "SALES_JOURNAL_EXPORT").ID}, {"@TypeID", lGreenTreeID}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'EXTERNAL_SYSTEM_TYPE', @TypeID)", colParameters))
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)
        ' Only account 1200 is mapped, so the sales line has no outside account.
        Dim lJournalID As Long = AddMarchSalesJournal(typConnection, sFolder, lGreenTreeID, "1200")

        ' The sales account has no GreenTree account: the user is told its location and account, and no file is written.
        Assert.False(clsJournalExport.Export(lJournalID, typConnection))
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory()
        ' The message names the unmapped line's location code and account number.
        Assert.Contains("HO 4000", sHistory)
        ' The failed mapping check stops the export before any file is written.
        Assert.False(File.Exists(sFolder & "GJ_J0042.csv"))

        ' This adds the missing sales line to the existing header. Crossing the one existing line
        ' with GL account 4000 supplies its location and header ID.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_MappingLines] ([Extrend_GL_Acct], [Extrend_GL_Loc], [GL_LocationID], [GL_AccountID], [GL_MappingHeaderID]) SELECT 'SALES', '10-', [L].[GL_LocationID], [A].[ID], [L].[GL_MappingHeaderID] FROM [FMS_GL_MappingLines] AS [L], [FMS_GL_Account] AS [A] WHERE [A].[GL_AccountNo] = '4000'"))
        Assert.True(clsJournalExport.Export(lJournalID, typConnection))

        ' No heading, a line each in its GreenTree account, and the mapping check's columns left out.
        Dim sLines() As String = File.ReadAllLines(sFolder & "GJ_J0042.csv").Where(Function(l) l <> "").ToArray()
        Assert.Equal(2, sLines.Length)
        ' The fields are account, journal number, description and signed amount. The sign carries
        ' the side, where the other format uses debit and credit columns.
        Assert.StartsWith("10-DEBTORS,J0042,March sales,250", sLines(0))
        Assert.StartsWith("10-SALES,J0042,March sales,-250", sLines(1))
        ' Every line has exactly four comma-separated fields.
        Assert.All(sLines, Sub(sLine) Assert.Equal(4, sLine.Split(","c).Length))
        ' The history is the same as after the failed export, so the successful export added no
        ' messages.
        Assert.Equal(sHistory, typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

End Class
