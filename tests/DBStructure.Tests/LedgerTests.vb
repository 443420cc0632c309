''' <summary>Finance, the general ledger: posting journals into the GL movements, budgets, GL master data; on the stand-in database.</summary>
Public Class LedgerTests

    ''' <summary>Adds a GL location and returns its ID.</summary>
    Friend Shared Function AddLocation(ByVal typConnection As clsConnectionVars, ByVal sCode As String) As Long
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_Location] ([Code], [Description], [Active]) VALUES (@Code, @Code, 1)", New Hashtable From {{"@Code", sCode}}))
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>Adds an account and its GL account; returns the GL account's ID.</summary>
    Friend Shared Function AddGLAccount(ByVal typConnection As clsConnectionVars, ByVal sAccountNo As String, Optional ByVal lAccountTypeID As Long = 0) As Long
        Dim colParameters As New Hashtable From {{"@No", sAccountNo}, {"@TypeID", lAccountTypeID}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_Account] ([AccountNo], [AccountName], [AccountTypeID], [IsDetailAccount], [Active]) VALUES (@No, @No, @TypeID, 1, 1)", colParameters))
        colParameters.Add("@AccountID", typConnection.dbcConnector.Identity())
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_Account] ([GL_AccountNo], [AccountID], [Active]) VALUES (@No, @AccountID, 1)", colParameters))
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>A GL year 2026 with one open period, March; returns the period's ID.</summary>
    Friend Shared Function AddOpenMarch(ByVal typConnection As clsConnectionVars) As Long
        Dim lOpenID As Long = AddParam(typConnection, "GL_PERIOD_STATUS", "OPEN", eGL_Period_Status.OPEN)
        Assert.True(clsGL_Year.InsertFMS_GL_Year(New cls_FMS_GL_Year With {.Name = "2026", .StartDate = #1/1/2026#, .EndDate = #12/31/2026#, .NoOfPeriods = 12, .StatusID = lOpenID}, typConnection))
        Dim lYearID As Long = typConnection.dbcConnector.Identity()
        Dim typPeriod As New cls_FMS_GL_Calendar With {.YearID = lYearID, .GLPeriod = "202603", .PeriodStartDate = #3/1/2026#, .PeriodEndDate = #3/31/2026#,
            .PeriodName = "March", .PeriodShortName = "Mar", .PeriodStatusID = lOpenID, .DebtorsReceiptsStatusID = lOpenID, .DebtorsInvoicingStatusID = lOpenID,
            .CreditorsInvoicesStatusID = lOpenID, .CreditorsPaymentsStatusID = lOpenID, .CreditorStatusID = lOpenID, .DebtorStatusID = lOpenID}
        Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(typPeriod, typConnection))
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub PostedJournalIsStampedWithABatchAndMovesTheGL()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = AddOpenMarch(typConnection)
        Dim lLocationID As Long = AddLocation(typConnection, "HO")
        Dim lExpenseID As Long = AddGLAccount(typConnection, "6100")
        Dim lAccruedID As Long = AddGLAccount(typConnection, "2200")
        AddParam(typConnection, "DOCUMENT_REF_TYPE", "JNL", eDocumentReferenceType.Journal)
        AddParam(typConnection, "JOURNAL_TYPE", "TAX", eJournalType.TaxJournal)
        Dim lGeneralID As Long = AddParam(typConnection, "JOURNAL_TYPE", "GEN", eJournalType.GeneralJournal)
        AddParam(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", "ENTERED", eJournalReviewProcessStatus.Entered)
        Dim lPostedID As Long = AddParam(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", "POSTED", eJournalReviewProcessStatus.Posted)
        AddParam(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", "CORRECTING", eJournalReviewProcessStatus.Correcting)
        AddParam(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", "CORRECTING_POSTED", eJournalReviewProcessStatus.Correcting_Posted)
        AddAutoNumber(typConnection, "PRE_JOURNAL", "FMS_JournalHeader", "FolioNo", "F")
        AddAutoNumber(typConnection, "JOURNAL", "FMS_JournalHeader", "JournalNo", "J")
        AddAutoNumber(typConnection, "JOURNAL_POSTING_BATCHNO", "FMS_JournalHeader", "BatchNo", "B")
        Dim typJournal As New cls_FMS_JournalHeader With {.JournalDescription = "Accrual", .JournalTypeID = lGeneralID, .Amount = 250, .GL_PeriodID = lPeriodID, .JournalDate = #3/15/2026#, .Active = DBConnector.YesNoType.Yes}
        typJournal.JournalDetail = {New cls_FMS_JournalDetail With {.JournalLineNo = 1, .GL_AccountID = lExpenseID, .GL_LocationID = lLocationID, .Amount = 250, .Description = "Expense"},
                                    New cls_FMS_JournalDetail With {.JournalLineNo = 2, .GL_AccountID = lAccruedID, .GL_LocationID = lLocationID, .Amount = -250, .Description = "Accrued"}}
        Assert.True(clsJournalFunction.SaveJournal(typJournal, Nothing, False, ICS_Enums.enumFormOpeningMode.New_Mode, #3/15/2026#, 0, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim dtlJournals As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID], [JournalNo] FROM [FMS_JournalHeader]")
        Assert.True(clsJournalPosting.PostJournal(dtlJournals, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(typJournal.ID, typConnection)
        Assert.Equal(lPostedID, typRead.ReviewProcessStatusID)
        Assert.Equal("B0001", typRead.BatchNo)
        Dim dtaMonthly As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GLAccountID], [GLLocationID], [MTDMovementAmount] FROM [FMS_GL_MonthlyMovement] WHERE [GLPeriodID] = " & lPeriodID & " ORDER BY [MTDMovementAmount]")
        Assert.Equal(2, dtaMonthly.Rows.Count)
        Assert.Equal(lAccruedID, CLng(dtaMonthly.Rows(0)("GLAccountID")))
        Assert.Equal(-250D, CDec(dtaMonthly.Rows(0)("MTDMovementAmount")))
        Assert.Equal(250D, CDec(typConnection.dbcConnector.GetDataTable("SELECT [YTDMovementAmount] FROM [FMS_GL_YearlyMovement] WHERE [GLAccountID] = " & lExpenseID).Rows(0)(0)))
        ' A posted journal is not posted again: the movements stay as they are.
        Assert.True(clsJournalPosting.PostJournal(dtlJournals, typConnection), typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(250D, CDec(typConnection.dbcConnector.GetDataTable("SELECT SUM([MTDMovementAmount]) FROM [FMS_GL_MonthlyMovement] WHERE [GLAccountID] = " & lExpenseID).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GLLocationsAndCostCentresAreSavedFoundAndTheirCodesTaken()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLocation As New cls_FMS_GL_Location With {.Code = "SYD", .Description = "Sydney"}
        Assert.True(clsGL_Location.InsertFMS_GL_Location(typLocation, typConnection))
        Dim lLocationID As Long = typConnection.dbcConnector.GetDataTable("SELECT MAX([ID]) FROM [FMS_GL_Location]").Rows(0)(0)
        Dim typRead As cls_FMS_GL_Location = clsGL_Location.GetFMS_GL_Location(lLocationID, typConnection)
        Assert.Equal("Sydney", typRead.Description)
        typRead.Description = "Sydney Office"
        Assert.True(clsGL_Location.UpdateFMS_GL_Location(typRead, typConnection))
        Assert.Equal("Sydney Office", clsGL_Location.GetFMS_GL_Location(" WHERE [Code] = 'SYD'", typConnection).Description)
        Assert.True(clsGL_Location.IsExistGL_Location("SYD", 0, typConnection))
        Assert.False(clsGL_Location.IsExistGL_Location("SYD", lLocationID, typConnection))

        ' A company with no parent saves its cost centre locally only.
        Dim typCostCentre As New cls_FMS_GL_CostCentre With {.Code = "ADM", .Description = "Administration"}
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
        lstAccounts.Add(2, New cls_FMS_Account With {.ID = 2, .AccountNo = "6100", .AccountName = "Repairs", .Position = 2, .Level = 1, .ParentID = 1, .IsDetailAccount = DBConnector.YesNoType.Yes, ._IsNew = True})

        Assert.True(clsAccount.SaveAccounts(lstAccounts, New cls_CompanyParent, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typParent As cls_FMS_Account = clsAccount.GetFMS_Account(" WHERE [AccountNo] = '6000'", typConnection)
        Dim typChild As cls_FMS_Account = clsAccount.GetFMS_Account(" WHERE [AccountNo] = '6100'", typConnection)
        Assert.Equal("Repairs", typChild.AccountName)
        Assert.Equal(typParent.ID, typChild.ParentID)
        Assert.Equal(DBConnector.YesNoType.Yes, typChild.IsDetailAccount)
        ' Deleting the parent deactivates it.
        typParent._IsDeleted = True
        Assert.True(clsAccount.SaveAccounts(New SortedList From {{1, typParent}}, New cls_CompanyParent, typConnection))
        Assert.Equal(DBConnector.YesNoType.No, clsAccount.GetFMS_Account(" WHERE [AccountNo] = '6000'", typConnection).Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GLMappingIsSavedWithItsLinesAndASecondSaveReplacesThem()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLocationID As Long = AddLocation(typConnection, "HO")
        Dim lSalesID As Long = AddGLAccount(typConnection, "4000")
        Dim lBankID As Long = AddGLAccount(typConnection, "1000")
        Dim typMapping As New cls_FMS_GLMappingHeader With {.TypeDescription = "Outside ledger", .Notes = "Monthly export"}
        typMapping.GLMappingDetail.Add("4000", New cls_FMS_GLMappingDetail With {.GL_AccountID = lSalesID, .GL_LocationID = lLocationID, .Extrend_GL_Acct = "SALES-01", .Extrend_GL_Loc = "L1"})
        typMapping.GLMappingDetail.Add("1000", New cls_FMS_GLMappingDetail With {.GL_AccountID = lBankID, .GL_LocationID = lLocationID, .Extrend_GL_Acct = "BANK-01", .Extrend_GL_Loc = "L1"})
        Dim lMappingID As Long

        Assert.True(clsGLMappingHeader.SaveGLMapping(typMapping, lMappingID, ICS_Enums.enumFormOpeningMode.New_Mode, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.Equal("Outside ledger", clsGLMappingHeader.GetFMS_GL_MappingHeader(lMappingID, typConnection).TypeDescription)
        Dim dvwLines As DataView = clsGLMappingDetail.GetGLMappingDetail_Dataview(lMappingID, typConnection)
        Assert.Equal(2, dvwLines.Count)
        Assert.Equal("BANK-01", dvwLines(0)("Export_GL_AcctNo"))
        Assert.Equal("1000", dvwLines(0)("GL_AcctNo"))
        ' Saving it again with one line leaves that line alone.
        typMapping.ID = lMappingID
        typMapping.GLMappingDetail.Remove("1000")
        Assert.True(clsGLMappingHeader.SaveGLMapping(typMapping, lMappingID, ICS_Enums.enumFormOpeningMode.MODE_EDIT, typConnection))
        Assert.Equal("SALES-01", Assert.Single(clsGLMappingDetail.GetGLMappingDetail_Dataview(lMappingID, typConnection).Cast(Of DataRowView)())("Export_GL_AcctNo"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BudgetOfAnAccountIsSavedWithItsMonthsBesideThePostedMovements()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = AddOpenMarch(typConnection)
        Dim lYearID As Long = clsGL_Calendar.GetGLYearID(lPeriodID, typConnection)
        Dim lLocationID As Long = AddLocation(typConnection, "HO")
        Dim lAccountID As Long = AddGLAccount(typConnection, "6100")
        ' March already holds 250 posted to the account.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsGLMonthlyMovement.GetSQL_Save_MonthlyMovement(New cls_FMS_GL_MonthlyMovement With {.GLLocationID = lLocationID, .GLAccountID = lAccountID, .GLPeriodID = lPeriodID, .MTDMovementAmount = 250}, typConnection)))

        Dim typBudget As cls_FMS_GL_Budget = clsGLBudget.GetFMS_GL_Budget(lLocationID, lAccountID, lYearID, typConnection)
        Assert.Equal(0L, typBudget.ID)
        Assert.Equal(250.0, typBudget._GLMovements(0).MTDMovementAmount)
        typBudget._GLMovements = {typBudget._GLMovements(0)}
        typBudget._GLMovements(0).BudgetAmount = 1000
        Assert.True(clsGLBudget.SaveFMS_GL_Budget(typBudget, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_FMS_GL_Budget = clsGLBudget.GetFMS_GL_Budget(lLocationID, lAccountID, lYearID, typConnection)
        Assert.True(typRead.ID > 0)
        Assert.Equal(1000.0, typRead._GLMovements(0).BudgetAmount)
        Assert.Equal(250.0, typRead._GLMovements(0).MTDMovementAmount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PeriodIsReadyToCloseOnlyWhenItsLedgersAreDistributedAndItsJournalsPostedOrReviewed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = AddOpenMarch(typConnection)
        Dim lEnteredID As Long = AddParam(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", "ENTERED", eJournalReviewProcessStatus.Entered)
        Dim lApprovedID As Long = AddParam(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", "APPROVED", eJournalReviewProcessStatus.Approved)
        Dim typPeriod As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(" WHERE [ID] = " & lPeriodID, typConnection)
        Assert.True(clsGL_CalendarFunction.IsOKToCloseGLPeriod(typPeriod, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' A journal entered but neither posted nor reviewed holds the period open.
        Dim colParameters As New Hashtable From {{"@PeriodID", lPeriodID}, {"@StatusID", lEnteredID}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_JournalHeader] ([JournalNo], [FolioNo], [GL_PeriodID], [ReviewProcessStatusID], [Active]) VALUES ('J0001', '', @PeriodID, @StatusID, 1)", colParameters))
        Dim lJournalID As Long = typConnection.dbcConnector.Identity()
        Assert.False(clsGL_CalendarFunction.IsOKToCloseGLPeriod(typPeriod, typConnection))
        Assert.Contains("frmGLPeriodClose_18", typConnection.chlHandler.GetMessageHistory())
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_JournalHeader] SET [ReviewProcessStatusID] = @StatusID WHERE [ID] = @ID", New Hashtable From {{"@StatusID", lApprovedID}, {"@ID", lJournalID}}))
        Assert.True(clsGL_CalendarFunction.IsOKToCloseGLPeriod(typPeriod, typConnection))
        ' A creditor journal updated into the ledger but not yet distributed to the GL holds it open too.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorJournal] ([JournalNo], [GLPeriodID], [JournalUpdated], [IsDistributed]) VALUES ('CJ0001', @PeriodID, 1, 0)", colParameters))
        Assert.False(clsGL_CalendarFunction.IsOKToCloseGLPeriod(typPeriod, typConnection))
        Assert.Contains("frmGLPeriodClose_13", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
