''' <summary>Finance jobs: GL accounts, names kept per language, and the yearly movements of the ledgers carried from year to year; on the stand-in database.</summary>
Partial Public Class FinanceJobsTests

    ''' <summary>
    ''' Adds a GL account and reads it by ID, checking that it points at the chart-of-accounts row
    ''' with the same number.
    ''' </summary>
    <Fact>
    Public Sub GLAccountIsFoundByItsID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGLAccountID As Long = LedgerTests.AddGLAccount(typConnection, "6100")

        Dim typRead As cls_FMS_GL_Account = clsGL_AccountFunction.GetFMS_GL_Account(lGLAccountID, typConnection)

        Assert.Equal(lGLAccountID, typRead.ID)
        Assert.Equal("6100", typRead.GL_AccountNo)
        ' AddGLAccount also leaves an FMS_Account row with AccountNo 6100, and the GL account's
        ' AccountID must be that row's ID.
        Assert.Equal(clsAccount.GetFMS_Account(" WHERE [AccountNo] = '6100'", typConnection).ID, typRead.AccountID)
        ' An ID with no GL account gives an object with ID 0 rather than Nothing.
        Assert.Equal(0L, clsGL_AccountFunction.GetFMS_GL_Account(lGLAccountID + 1, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a debtor and a creditor in language 1, renames them in language 2, and checks that
    ''' each language reads its own name.
    ''' </summary>
    <Fact>
    Public Sub DebtorAndCreditorNamesAreKeptPerLanguage()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        AddParam(typConnection, "SYS_PREFERENCES", "LANGCOMBO", 0, 1)
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D001", .DebtorName = "Acme Stores"}
        Dim typCreditor As New cls_Creditor With {.Code = "C001", .Name = "Paper Mills"}
        Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection))
        Assert.True(clsCreditor.InsertCreditor(typCreditor, typConnection))

        ' With the handler switched to language 2, the edits below go to per-language rows instead
        ' of over the names saved first.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        Dim typDebtorRead As cls_Debtor = clsDebtor.GetDebtor(typDebtor.ID, typConnection)
        typDebtorRead.DebtorName = "Acme Magasins"
        ' The message history is the assert's failure text, so a refused save shows what was
        ' logged.
        Assert.True(clsDebtor.SaveDebtor(typDebtorRead, ICS_Enums.enumFormOpeningMode.MODE_EDIT, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim typCreditorRead As cls_Creditor = clsCreditor.GetCreditor(typCreditor.ID, typConnection)
        typCreditorRead.Name = "Papeteries"
        Assert.True(clsCreditor.SaveCreditor(typCreditorRead, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.Equal("Acme Magasins", clsDebtor.GetDebtor(typDebtor.ID, typConnection).DebtorName)
        Assert.Equal("Papeteries", clsCreditor.GetCreditor(typCreditor.ID, typConnection).Name)
        ' IsExist_Debtor_ML and IsExist_Creditor_ML confirm that a language-2 row now exists for
        ' each record.
        Assert.True(clsDebtor_ML.IsExist_Debtor_ML(typDebtor.ID, 2, typConnection))
        Assert.True(clsCreditor_ML.IsExist_Creditor_ML(typCreditor.ID, 2, typConnection))
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        ' Back in language 1 the original names are read, so the language-2 saves did not
        ' overwrite the base rows.
        Assert.Equal("Acme Stores", clsDebtor.GetDebtor(typDebtor.ID, typConnection).DebtorName)
        Assert.Equal("Paper Mills", clsCreditor.GetCreditor(typCreditor.ID, typConnection).Name)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Does the same for a GL account, a location and a cost centre, whose saves also need the
    ''' program-wide language set alongside the handler's.
    ''' </summary>
    <Fact>
    Public Sub AccountLocationAndCostCentreNamesAreKeptPerLanguage()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        AddParam(typConnection, "SYS_PREFERENCES", "LANGCOMBO", 0, 1)
        ' SaveAccounts takes a SortedList keyed by account ID. _IsNew True makes this account an
        ' insert, and YesNoType.Yes marks it a detail account.
        Dim lstAccounts As New SortedList From {{1, New cls_FMS_Account With {.ID = 1, .AccountNo = "6100", .AccountName = "Repairs", .Position = 1, .IsDetailAccount = DBConnector.YesNoType.Yes, ._IsNew = True}}}
        Assert.True(clsAccount.SaveAccounts(lstAccounts, New cls_CompanyParent, typConnection), typConnection.chlHandler.GetMessageHistory())
        Assert.True(clsGL_Location.InsertFMS_GL_Location(New cls_FMS_GL_Location With {.Code = "SYD", .Description = "Sydney"}, typConnection))
        Dim typCostCentre As New cls_FMS_GL_CostCentre With {.Code = "ADM", .Description = "Administration"}
        ' The insert fills typCostCentre.ID, which the later update and reads depend on.
        Assert.True(clsGLCostCentre.InsertFMS_GL_CostCentre(typCostCentre, New cls_CompanyParent, typConnection))

        ' A cost centre's account numbers are rebuilt with the GL format's separator.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('GL_FORMATS', 'GL_Format', @Separator)", New Hashtable From {{"@Separator", "-"}}))

        ' The calling program keeps the handler's language and its own in step.
        Dim iLanguageID As Integer = Mod_GlobalVariables.sysInfo.CurrentLanguageID
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        Mod_GlobalVariables.sysInfo.CurrentLanguageID = 2
        Dim typAccount As cls_FMS_Account = Nothing, typLocation As cls_FMS_GL_Location = Nothing
        Try
            typAccount = clsAccount.GetFMS_Account(" WHERE [AccountNo] = '6100'", typConnection)
            typAccount.AccountName = "Reparaturen"
            ' The edited account goes through the same SaveAccounts call, this time keyed by its
            ' stored ID.
            Assert.True(clsAccount.SaveAccounts(New SortedList From {{typAccount.ID, typAccount}}, New cls_CompanyParent, typConnection), typConnection.chlHandler.GetMessageHistory())
            typLocation = clsGL_Location.GetFMS_GL_Location(" WHERE [Code] = 'SYD'", typConnection)
            typLocation.Description = "Sydney Buero"
            Assert.True(clsGL_Location.UpdateFMS_GL_Location(typLocation, typConnection), typConnection.chlHandler.GetMessageHistory())
            typCostCentre.Description = "Verwaltung"
            Assert.True(clsGLCostCentre.UpdateFMS_GL_CostCentre(typCostCentre, typConnection), typConnection.chlHandler.GetMessageHistory())

            ' Each read happens while both language settings are 2, so it returns the language-2
            ' name.
            Assert.Equal("Reparaturen", clsAccount.GetFMS_Account(" WHERE [ID] = " & typAccount.ID, typConnection).AccountName)
            Assert.Equal("Sydney Buero", clsGL_Location.GetFMS_GL_Location(typLocation.ID, typConnection).Description)
            Assert.Equal("Verwaltung", clsGLCostCentre.GetFMS_GL_CostCentre(typCostCentre.ID, typConnection).Description)
            Assert.True(clsAccount_ML.IsExist_FMS_Account_ML(typAccount.ID, 2, typConnection))
            Assert.True(clsGL_Location_ML.IsExist_FMS_GL_Location_ML(typLocation.ID, 2, typConnection))
            Assert.True(clsGLCostCentre_ML.IsExist_FMS_GL_CostCentre_ML(typCostCentre.ID, 2, typConnection))
        Finally
            ' Restored in Finally so that a failing assert does not leave the global language at 2
            ' for later tests in the same process.
            Mod_GlobalVariables.sysInfo.CurrentLanguageID = iLanguageID
        End Try
        ' The handler's language is reset after the Try. The base names are then read again to
        ' show the language-2 edits went to separate rows.
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        Assert.Equal("Repairs", clsAccount.GetFMS_Account(" WHERE [ID] = " & typAccount.ID, typConnection).AccountName)
        Assert.Equal("Sydney", clsGL_Location.GetFMS_GL_Location(typLocation.ID, typConnection).Description)
        Assert.Equal("Administration", clsGLCostCentre.GetFMS_GL_CostCentre(typCostCentre.ID, typConnection).Description)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Writes a period name and a year name for language 2 through the per-language SQL builders,
    ''' then checks that each language reads its own names.
    ''' </summary>
    <Fact>
    Public Sub GLYearAndPeriodNamesWrittenForALanguageAreReadInIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        AddParam(typConnection, "SYS_PREFERENCES", "LANGCOMBO", 0, 1)
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        ' GetBasicDetails returns the period together with its YearID, which is used to fetch the
        ' year.
        Dim typPeriod As cls_FMS_GL_Calendar = clsGL_Calendar.GetBasicDetails(lPeriodID, typConnection)

        typConnection.chlHandler.Language.CurrentLanguageID = 2
        typPeriod.PeriodName = "Maerz"
        typPeriod.PeriodShortName = "Mrz"
        ' The per-language SQL is built only after the switch to language 2, and ExecSQL runs it.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsGL_Calendar_ML.GetSQL_Insert_FMS_GL_Calendar_ML(typPeriod, typConnection)))
        Dim typYear As cls_FMS_GL_Year = clsGL_Year.GetFMS_GL_Year(typPeriod.YearID, typConnection)
        typYear.Name = "GJ 2026"
        Assert.True(typConnection.dbcConnector.ExecSQL(clsGL_Year_ML.GetSQL_Insert_FMS_GL_Year_ML(typYear, typConnection)))

        Dim sPeriod As String = "", sShortName As String = ""
        ' GetDetails fills sPeriod and sShortName through its arguments. The period code stays
        ' 202603 in every language, while the short name follows the handler's language.
        Assert.True(New clsGL_Calendar().GetDetails(lPeriodID, sPeriod, sShortName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler))
        Assert.Equal("202603", sPeriod)
        Assert.Equal("Mrz", sShortName)
        Assert.Equal("GJ 2026", clsGL_Year.GetFMS_GL_Year(typPeriod.YearID, typConnection).Name)
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        Assert.True(New clsGL_Calendar().GetDetails(lPeriodID, sPeriod, sShortName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler))
        ' In language 1 the short name and the year name come from the base rows again.
        Assert.Equal("Mar", sShortName)
        Assert.Equal("2026", clsGL_Year.GetFMS_GL_Year(typPeriod.YearID, typConnection).Name)
        ' A name left empty is refused before any SQL is built.
        typYear.Name = ""
        Assert.Equal("", clsGL_Year_ML.GetSQL_Insert_FMS_GL_Year_ML(typYear, typConnection))
        Assert.Contains("[Name] cannot be empty.", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BalanceSheetAccountOpensEachYearAtTheYearBeforesClosingBalance()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order LedgerTests adds them: the balance sheet account type is kept for the process.
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        Dim l2026ID As Long = clsGL_Calendar.GetBasicDetails(lPeriodID, typConnection).YearID
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        ' The account type ID comes from the GL_ACCOUNT_TYPE parameter, and only this account gets
        ' it.
        Dim lBankID As Long = LedgerTests.AddGLAccount(typConnection, "1000", clsParamVar.GetID(typConnection, "GL_ACCOUNT_TYPE", 1, ManageParameters.ReturnTypes.NumField1))
        Assert.True(clsGL_Year.InsertFMS_GL_Year(New cls_FMS_GL_Year With {.Name = "2025", .StartDate = #1/1/2025#, .EndDate = #12/31/2025#, .NoOfPeriods = 12}, typConnection))
        ' Identity is read straight after the year insert, before any other SQL runs, so it
        ' returns the new year's ID.
        Dim l2025ID As Long = typConnection.dbcConnector.Identity()
        ' Save builds and runs the yearly movement SQL for one year and amount, always for the
        ' same account and location.
        Dim Save = Function(lYearID As Long, decAmount As Decimal) typConnection.dbcConnector.ExecSQL(clsGLYearlyMovement.GetSQL_Save_YearlyMovement(
                       New cls_FMS_GL_YearlyMovement With {.GLYearID = lYearID, .GLAccountID = lBankID, .GLLocationID = lLocationID, .YTDMovementAmount = decAmount}, typConnection))

        Assert.True(Save(l2025ID, 100))
        Assert.True(Save(l2026ID, 30))
        ' A late posting to 2025 carries into 2026's opening balance.
        Assert.True(Save(l2025ID, 20))

        ' Worked: 2025 takes 100 then 20, giving YTD 120 from an opening of 0. 2026 opens at 0 +
        ' 120 = 120 and moves 30. The second 2025 save adds to the existing row, so each account
        ' and year keeps one row.
        Dim dtaYears As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GLYearID], [OpeningBalance], [YTDMovementAmount] FROM [FMS_GL_YearlyMovement] WHERE [GLAccountID] = " & lBankID)
        Assert.Equal(2, dtaYears.Rows.Count)
        Dim row2025 As DataRow = dtaYears.Select("GLYearID = " & l2025ID)(0), row2026 As DataRow = dtaYears.Select("GLYearID = " & l2026ID)(0)
        Assert.Equal(0D, CDec(row2025("OpeningBalance")))
        Assert.Equal(120D, CDec(row2025("YTDMovementAmount")))
        Assert.Equal(120D, CDec(row2026("OpeningBalance")))
        Assert.Equal(30D, CDec(row2026("YTDMovementAmount")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Posts invoices for one debtor and one creditor to December of 2025 and March of 2026, then
    ''' checks the yearly invoice totals and the balance carried into 2026.
    ''' </summary>
    <Fact>
    Public Sub DebtorAndCreditorLedgersOpenEachYearAtTheYearBeforesBalance()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lMarchID As Long = LedgerTests.AddOpenMarch(typConnection)
        Dim l2026ID As Long = clsGL_Calendar.GetBasicDetails(lMarchID, typConnection).YearID
        Assert.True(clsGL_Year.InsertFMS_GL_Year(New cls_FMS_GL_Year With {.Name = "2025", .StartDate = #1/1/2025#, .EndDate = #12/31/2025#, .NoOfPeriods = 12}, typConnection))
        Dim l2025ID As Long = typConnection.dbcConnector.Identity()
        ' A December period is added to the new 2025 year so that postings can be made to that
        ' year.
        Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(New cls_FMS_GL_Calendar With {.YearID = l2025ID, .GLPeriod = "202512", .PeriodStartDate = #12/1/2025#, .PeriodEndDate = #12/31/2025#,
            .PeriodName = "December", .PeriodShortName = "Dec"}, typConnection))
        ' Identity is read right after the period insert to get the December period's ID.
        Dim lDecemberID As Long = typConnection.dbcConnector.Identity()
        ' Invoices of debtor 7 and of creditor 5: 100 in December, 30 in March, then 20 more posted late to December.
        For Each typPosting In {Tuple.Create(lDecemberID, 100D), Tuple.Create(lMarchID, 30D), Tuple.Create(lDecemberID, 20D)}
            ' GetUpdateYearlyMovementAmount turns a period and amount into the movement of that
            ' period's year, and GetSQL_Save_YearlyMovement writes it. The debtor builder takes an
            ' extra True argument that the creditor one does not.
            Assert.True(typConnection.dbcConnector.ExecSQL(clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(
                clsDebtorYearlyMovement.GetUpdateYearlyMovementAmount(7, typPosting.Item1, typPosting.Item2, eDebtorUpdateMovementTypes.Invoices, typConnection), True, typConnection)))
            Assert.True(typConnection.dbcConnector.ExecSQL(clsCreditorYearlyMovement.GetSQL_Save_YearlyMovement(
                clsCreditorYearlyMovement.GetUpdateYearlyMovementAmount(5, typPosting.Item1, typPosting.Item2, eCreditorUpdateMovementTypes.Invoices, typConnection), typConnection)))
        Next

        For Each sLedger As String In {"Debtor", "Creditor"}
            ' The table name is built from the ledger name. No filter is needed because the only
            ' rows are the ones posted here, one per year.
            Dim dtaYears As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GLYearID], [YTDInvoices], [CurrentBalance] FROM [FMS_" & sLedger & "YearlyMovement]")
            Assert.Equal(2, dtaYears.Rows.Count)
            Dim row2025 As DataRow = dtaYears.Select("GLYearID = " & l2025ID)(0), row2026 As DataRow = dtaYears.Select("GLYearID = " & l2026ID)(0)
            ' Worked: 2025 has 100 + 20 = 120 of invoices and a balance of 120. 2026 has 30 of its
            ' own and a balance of 120 + 30 = 150, so the late December posting also raised 2026.
            Assert.Equal(120D, CDec(row2025("YTDInvoices")))
            Assert.Equal(120D, CDec(row2025("CurrentBalance")))
            Assert.Equal(30D, CDec(row2026("YTDInvoices")))
            Assert.Equal(150D, CDec(row2026("CurrentBalance")))
        Next
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
