''' <summary>Finance set-up data: exchange rates, invoice runs, standing journals, bank reconciliation templates; on the stand-in database.</summary>
Public Class FinanceSetupTests

    ''' <summary>
    ''' Saves three rates for currency 7: one early in the month, one mid-month, then a second save
    ''' on that mid-month day. It checks that a lookup returns the newest rate whose effective time
    ''' is at or before the time asked, and that the second same-day save replaces the first instead
    ''' of adding a row.
    ''' </summary>
    <Fact>
    Public Sub ExchangeRateInForceOnADateIsTheLatestOneFromBeforeIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsExchangeRate.SaveExchangeRate(New cls_FMS_ExchangeRate With {.CurrencyID = 7, .ExchangeRate = 0.651234, .EffectiveDateTime = #3/1/2026#}, typConnection))
        Assert.True(clsExchangeRate.SaveExchangeRate(New cls_FMS_ExchangeRate With {.CurrencyID = 7, .ExchangeRate = 0.66, .EffectiveDateTime = #3/15/2026#}, typConnection))
        ' Saving the rate of the same day again replaces it.
        Assert.True(clsExchangeRate.SaveExchangeRate(New cls_FMS_ExchangeRate With {.CurrencyID = 7, .ExchangeRate = 0.67, .EffectiveDateTime = #3/15/2026#}, typConnection))

        ' Asked for the evening before the mid-month rate takes effect, the lookup still finds the
        ' first rate as the latest in force, so 0.651234 comes back, not 0.66 or 0.67.
        Assert.Equal(0.651234D, clsExchangeRate.GetExchangeRateValue(7, #3/14/2026 11:00:00 PM#, typConnection))
        ' Several days after the mid-month rate, the lookup reads 0.67 from the replacing save;
        ' the 0.66 it overwrote is gone.
        Assert.Equal(0.67D, clsExchangeRate.GetExchangeRateValue(7, #3/20/2026#, typConnection))
        ' Before the first saved rate, the lookup returns 0, and the empty message history checked
        ' below shows it posts no message either.
        Assert.Equal(0D, clsExchangeRate.GetExchangeRateValue(7, #2/20/2026#, typConnection))
        ' Three saves leave only two rows, because both mid-month saves landed on one row.
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_ExchangeRate]").Rows.Count)
        ' An empty message history means no save or lookup above reported anything through the
        ' handler; the tests in this file close with this check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Runs the saves with the thread culture set to German, where 0.65 is formatted as "0,65". The
    ''' values read back afterwards show the fractions were stored intact.
    ''' </summary>
    <Fact>
    Public Sub RatesWithAFractionAreSavedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The current culture is kept so that the Finally block can put it back. Otherwise later
        ' tests on the same thread would format numbers and dates with a comma separator.
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' Two forecast saves on the same date. The read below returns the second one's 0.67,
            ' so a same-day save replaces the earlier one for forecast rates as well.
            Assert.True(clsForecastExchangeRate.SaveExchangeRate(New cls_FMS_ForecastExchangeRate With {.CurrencyID = 7, .ExchangeRate = 0.65, .EffectiveDateTime = #3/1/2026#}, typConnection))
            Assert.True(clsForecastExchangeRate.SaveExchangeRate(New cls_FMS_ForecastExchangeRate With {.CurrencyID = 7, .ExchangeRate = 0.67, .EffectiveDateTime = #3/1/2026#}, typConnection))
            ' An actual rate with six decimal places, saved under the same comma culture, checks
            ' that the full fraction is kept.
            Assert.True(clsExchangeRate.SaveExchangeRate(New cls_FMS_ExchangeRate With {.CurrencyID = 7, .ExchangeRate = 0.651234, .EffectiveDateTime = #3/1/2026#}, typConnection))
        Finally
            ' This runs in Finally, so a failed assertion inside the Try still restores the
            ' culture before the reads.
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try

        ' The reads run after the culture is restored, so they test the stored values and not any
        ' formatting on read. The next day still falls under the rate effective the day before.
        Assert.Equal(0.67D, clsForecastExchangeRate.GetForecastExchangeRate(7, #3/2/2026#, typConnection))
        Assert.Equal(0.651234D, clsExchangeRate.GetExchangeRateValue(7, #3/2/2026#, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' UpdateInvoiceRunInvoicedFlag sets a run's Invoiced flag by checking whether any pre-invoice
    ''' header still refers to the run. The test calls it once with a header present and once after
    ''' the header is deleted.
    ''' </summary>
    <Fact>
    Public Sub InvoiceRunIsMarkedInvoicedOnceNoPreInvoiceOfItRemains()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsInvoiceRun.InsertFMS_InvoiceRun(New cls_FMS_InvoiceRun With {.RunNo = "RUN-3", .RunDate = #3/31/2026#, .FromDate = #3/1/2026#, .UpToDate = #3/31/2026#}, typConnection))
        ' The insert reports only success, so the run is read back by its RunNo to get its ID.
        Dim typRun As cls_FMS_InvoiceRun = clsInvoiceRun.GetFMS_InvoiceRun(" WHERE [RunNo] = 'RUN-3'", typConnection)
        Assert.Equal(#3/1/2026#, typRun.FromDate)
        ' A bare pre-invoice header is linked to the run. Identity() then returns its ID for the
        ' delete further down.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_PreInvoiceHeader] ([InvoiceRunID]) VALUES (@RunID)", New Hashtable From {{"@RunID", typRun.ID}}))
        Dim lPreInvoiceID As Long = typConnection.dbcConnector.Identity()

        ' While that header exists, the update leaves Invoiced at No.
        Assert.True(clsInvoiceRun.UpdateInvoiceRunInvoicedFlag(typRun.ID, typConnection))
        Assert.Equal(DBConnector.YesNoType.No, clsInvoiceRun.GetFMS_InvoiceRun(typRun.ID, typConnection).Invoiced)
        Assert.True(typConnection.dbcConnector.ExecSQL("DELETE FROM [FMS_PreInvoiceHeader] WHERE [ID] = @ID", New Hashtable From {{"@ID", lPreInvoiceID}}))
        ' After the header is deleted, the same call sets Yes. The flag is worked out again on
        ' each call from the headers that remain.
        Assert.True(clsInvoiceRun.UpdateInvoiceRunInvoicedFlag(typRun.ID, typConnection))
        Assert.Equal(DBConnector.YesNoType.Yes, clsInvoiceRun.GetFMS_InvoiceRun(typRun.ID, typConnection).Invoiced)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a header, then two lines against it, and reads both back. It then checks that
    ''' IsExist_FMS_StandingJournal treats the code as taken, except when the journal's own ID is
    ''' passed to be left out.
    ''' </summary>
    <Fact>
    Public Sub StandingJournalIsSavedWithItsLinesAndItsCodeIsTaken()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typHeader As New cls_FMS_StandingJNLHeader With {.StandingJNLCode = "RENT", .JournalDescription = "Monthly rent", .Amount = 1200, .Active = 1}
        Assert.True(clsStandingJNLHeader.InsertFMS_StandingJNLHeader(typHeader, typConnection))
        ' The header insert returns only a Boolean, so the new ID is read back by code before the
        ' lines can refer to it.
        Dim lHeaderID As Long = clsStandingJNLHeader.GetFMS_StandingJNLHeader(" WHERE [StandingJNLCode] = 'RENT'", typConnection).ID
        ' The two lines of +1200 and −1200 sum to zero, matching the header amount of 1200 on the
        ' debit side.
        Assert.True(clsStandingJNLDetail.InsertFMS_StandingJNLDetail(New cls_FMS_StandingJNLDetail With {.JournalHeaderID = lHeaderID, .JournalLineNo = 1, .GL_AccountID = 61, .Amount = 1200, .Description = "Rent"}, typConnection))
        Assert.True(clsStandingJNLDetail.InsertFMS_StandingJNLDetail(New cls_FMS_StandingJNLDetail With {.JournalHeaderID = lHeaderID, .JournalLineNo = 2, .GL_AccountID = 10, .Amount = -1200, .Description = "Bank"}, typConnection))

        Dim typRead As cls_FMS_StandingJNLHeader = clsStandingJNLHeader.GetFMS_StandingJNLHeader(lHeaderID, typConnection)
        Assert.Equal("Monthly rent", typRead.JournalDescription)
        ' The dataview for the header ID lists exactly the two lines inserted.
        Assert.Equal(2, clsStandingJNLDetail.GetStandingJNLDetail_Dataview(lHeaderID, typConnection).Count)
        typRead.LastUsedDate = #3/31/2026#
        ' Only LastUsedDate has changed on the object, and this dedicated update writes it. The
        ' next read shows the new date stored.
        Assert.True(clsStandingJNLHeader.UpdateLastUsedDate_FMS_StandingJNL(typRead, typConnection))
        Assert.Equal(#3/31/2026#, clsStandingJNLHeader.GetFMS_StandingJNLHeader(lHeaderID, typConnection).LastUsedDate)
        ' Without an ID to leave out, the code RENT is found in use.
        Assert.True(clsStandingJNL.IsExist_FMS_StandingJournal("RENT", typConnection))
        ' Passing the header's own ID leaves that row out, so the code counts as free for the
        ' journal that already holds it. This lets an edit keep its code.
        Assert.False(clsStandingJNL.IsExist_FMS_StandingJournal("RENT", typConnection, lHeaderID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReconciliationExtraTemplateIsSavedAndItsCodeIsTaken()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Amount 12.5 is a Decimal literal, so the round trip can be compared exactly.
        Dim typTemplate As New cls_FMS_ReconciliationExtraTemplate With {.TemplateCode = "FEES", .TemplateDescription = "Monthly bank fees", .BankAccountID = 3, .GLAccountID = 62, .Amount = 12.5D, .Description = "Account keeping fee"}
        Assert.True(clsReconciliationExtraTemplate.InsertFMS_ReconciliationExtraTemplate(typTemplate, typConnection))

        ' Read back by TemplateCode because the insert returns only a Boolean.
        Dim typRead As cls_FMS_ReconciliationExtraTemplate = clsReconciliationExtraTemplate.GetFMS_ReconciliationExtraTemplate(" WHERE [TemplateCode] = 'FEES'", typConnection)
        Assert.Equal("Monthly bank fees", typRead.TemplateDescription)
        Assert.Equal(12.5D, typRead.Amount)
        typRead.Amount = 15
        ' The update writes the changed Amount, and the read by ID then shows 15.
        Assert.True(clsReconciliationExtraTemplate.UpdateFMS_ReconciliationExtraTemplate(typRead, typConnection))
        Assert.Equal(15D, clsReconciliationExtraTemplate.GetFMS_ReconciliationExtraTemplate(typRead.ID, typConnection).Amount)
        ' This method takes the ID to leave out before the connection, unlike the standing journal
        ' check. An ID of 0 leaves no row out, so FEES is found.
        Assert.True(clsReconciliationExtraTemplate.IsExist_FMS_ReconciliationExtraTemplate("FEES", 0, typConnection))
        ' With the template's own ID left out, its code counts as free, as an edit of the same
        ' template needs.
        Assert.False(clsReconciliationExtraTemplate.IsExist_FMS_ReconciliationExtraTemplate("FEES", typRead.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Changes the amount and both date fields on a read-back header. It then runs the SQL text
    ''' from GetSQL_Update_FMS_StandingJNLHeader_NonML directly and checks that all three values
    ''' were stored.
    ''' </summary>
    <Fact>
    Public Sub StandingJournalEditedInAnotherLanguageKeepsItsDates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsStandingJNLHeader.InsertFMS_StandingJNLHeader(New cls_FMS_StandingJNLHeader With {.StandingJNLCode = "RENT", .JournalDescription = "Monthly rent", .Amount = 1200, .Active = 1}, typConnection))
        Dim typHeader As cls_FMS_StandingJNLHeader = clsStandingJNLHeader.GetFMS_StandingJNLHeader(" WHERE [StandingJNLCode] = 'RENT'", typConnection)
        typHeader.Amount = 1300
        typHeader.LastUsedDate = #3/31/2026#
        typHeader.LastUpDated = #4/2/2026#

        ' The update SQL is built as text and run with ExecSQL. If it fails, the assertion message
        ' carries the connector's last error; the ?. gives Nothing when there is no exception.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsStandingJNLHeader.GetSQL_Update_FMS_StandingJNLHeader_NonML(typHeader, typConnection)), typConnection.dbcConnector.GetErrorException()?.Message)

        Dim typRead As cls_FMS_StandingJNLHeader = clsStandingJNLHeader.GetFMS_StandingJNLHeader(typHeader.ID, typConnection)
        ' 1300 replaces the inserted 1200, so the SQL writes Amount as well as the dates.
        Assert.Equal(1300.0, typRead.Amount)
        ' The date set only on the object is now in the table, so the SQL includes LastUsedDate.
        Assert.Equal(#3/31/2026#, typRead.LastUsedDate)
        Assert.Equal(#4/2/2026#, typRead.LastUpDated)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StandingJournalWithFractionsIsSavedAndUpdatedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        ' Declared outside the Try so the reads after the Finally can still use the header ID.
        Dim lHeaderID As Long
        Try
            ' A header amount of 120.5 is saved under the comma culture; the last check in the
            ' test reads it back unchanged.
            Assert.True(clsStandingJNLHeader.InsertFMS_StandingJNLHeader(New cls_FMS_StandingJNLHeader With {.StandingJNLCode = "FX", .JournalDescription = "Overseas fee", .Amount = 120.5, .Active = 1}, typConnection))
            lHeaderID = clsStandingJNLHeader.GetFMS_StandingJNLHeader(" WHERE [StandingJNLCode] = 'FX'", typConnection).ID
            ' The line holds both a fractional amount and an exchange rate of 1.25. Each is
            ' formatted under the German culture when saved.
            Assert.True(clsStandingJNLDetail.InsertFMS_StandingJNLDetail(New cls_FMS_StandingJNLDetail With {.JournalHeaderID = lHeaderID, .JournalLineNo = 1, .GL_AccountID = 61, .Amount = 120.5, .ExchangeRate = 1.25D, .Description = "Fee"}, typConnection))
            ' The header has only this one line, so filtering on JournalHeaderID returns it.
            Dim typLine As cls_FMS_StandingJNLDetail = clsStandingJNLDetail.GetFMS_StandingJNLDetail(" WHERE [JournalHeaderID] = " & lHeaderID, typConnection)
            typLine.Amount = 99.75
            ' The update rewrites the line with Amount 99.75 while the comma culture is still
            ' active.
            Assert.True(clsStandingJNLDetail.UpdateFMS_StandingJNLDetail(typLine, typConnection))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try

        ' Read back after the culture is restored, so the stored numbers are what is compared.
        Dim typRead As cls_FMS_StandingJNLDetail = clsStandingJNLDetail.GetFMS_StandingJNLDetail(" WHERE [JournalHeaderID] = " & lHeaderID, typConnection)
        Assert.Equal(99.75, typRead.Amount)
        ' The update did not touch the exchange rate, and 1.25 survives both the insert and the
        ' update.
        Assert.Equal(1.25D, typRead.ExchangeRate)
        ' The line's update leaves the header's amount at 120.5.
        Assert.Equal(120.5, clsStandingJNLHeader.GetFMS_StandingJNLHeader(" WHERE [ID] = " & lHeaderID, typConnection).Amount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' GetSQL_SaveStandingStandingJNLDetailFromDistribution builds SQL that copies the header's
    ''' distribution rows into standing journal lines. Rows on the same GL account are merged into
    ''' one line.
    ''' </summary>
    <Fact>
    Public Sub StandingJournalTakesItsLinesFromADistributionOneLinePerAccount()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsStandingJNLHeader.InsertFMS_StandingJNLHeader(New cls_FMS_StandingJNLHeader With {.StandingJNLCode = "ACCR", .JournalDescription = "Accruals", .Active = 1}, typConnection))
        Dim lHeaderID As Long = clsStandingJNLHeader.GetFMS_StandingJNLHeader(" WHERE [StandingJNLCode] = 'ACCR'", typConnection).ID
        ' Two distribution rows on the expense account and one on accrued liabilities.
        For Each objRow In {New With {.Account = 61, .Amount = 100D}, New With {.Account = 61, .Amount = 50D}, New With {.Account = 22, .Amount = -150D}}
            ' The distribution rows are written directly, with location 1 and rate 1, against the
            ' standing journal header.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_DistributionDetail] ([JournalHeaderID], [GL_AccountID], [GL_LocationID], [Amount], [ExchangeRate]) VALUES (@HeaderID, @Account, 1, @Amount, 1)",
                                                           New Hashtable From {{"@HeaderID", lHeaderID}, {"@Account", objRow.Account}, {"@Amount", objRow.Amount}}))
        Next

        ' The builder returns SQL only; CompleteTransaction runs it.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsStandingJNLDetail.GetSQL_SaveStandingStandingJNLDetailFromDistribution(lHeaderID, typConnection)))

        ' Sorted by account so that the arrays below can be compared in a fixed order.
        Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [Amount], [JournalLineNo] FROM [FMS_StandingJNLDetail] WHERE [JournalHeaderID] = " & lHeaderID & " ORDER BY [GL_AccountID]")
        ' Three distribution rows become two lines: account 22 and account 61.
        Assert.Equal({22L, 61L}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("GL_AccountID"))).ToArray())
        ' Account 61's 100 and 50 are summed into one line of 150. Account 22 keeps −150, so the
        ' lines still total 0.
        Assert.Equal({-150D, 150D}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Amount"))).ToArray())
        ' Each line copied takes its own number.
        Assert.Equal({1L, 2L}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("JournalLineNo"))).OrderBy(Function(l) l).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GLYearIsSavedWithItsPeriodsAndAClosedLedgerRefusesItsDates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Status IDs are found by matching NumField1 of GL_PERIOD_STATUS rows. OPEN is the enum
        ' value, and 2 is the status that the assertions below treat as closed.
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.OPEN, ManageParameters.ReturnTypes.NumField1)
        Dim lClosedID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", 2, ManageParameters.ReturnTypes.NumField1)
        ' The year covers two months split into two periods; both the year and every period status
        ' start as open.
        Dim typYear As New cls_FMS_GL_Year With {.Name = "2026", .StartDate = #1/1/2026#, .EndDate = #2/28/2026#, .NoOfPeriods = 2, .StatusID = lOpenID}
        ' January is open; February is open but for debtors' receipts, which are closed.
        typYear._GL_Calendar = {New cls_FMS_GL_Calendar With {.GLPeriod = "202601", .PeriodName = "January", .PeriodShortName = "Jan", .PeriodStartDate = #1/1/2026#, .PeriodEndDate = #1/31/2026#,
                                    .PeriodStatusID = lOpenID, .DebtorsReceiptsStatusID = lOpenID, .DebtorsInvoicingStatusID = lOpenID, .CreditorsInvoicesStatusID = lOpenID, .CreditorsPaymentsStatusID = lOpenID, .CreditorStatusID = lOpenID, .DebtorStatusID = lOpenID},
                                New cls_FMS_GL_Calendar With {.GLPeriod = "202602", .PeriodName = "February", .PeriodShortName = "Feb", .PeriodStartDate = #2/1/2026#, .PeriodEndDate = #2/28/2026#,
                                    .PeriodStatusID = lOpenID, .DebtorsReceiptsStatusID = lClosedID, .DebtorsInvoicingStatusID = lOpenID, .CreditorsInvoicesStatusID = lOpenID, .CreditorsPaymentsStatusID = lOpenID, .CreditorStatusID = lOpenID, .DebtorStatusID = lOpenID}}

        ' SaveCalendar writes the year together with the periods in _GL_Calendar.
        Assert.True(clsCalendar.SaveCalendar(typYear, typConnection))

        ' The year is read back by name, because SaveCalendar returns only a Boolean.
        Dim lYearID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_GL_Year] WHERE [Name] = '2026'").Rows(0)(0))
        Dim typRead As cls_FMS_GL_Year = clsCalendar.GetFinancialYear(lYearID, typConnection)
        Assert.Equal(#2/28/2026#, typRead.EndDate)
        ' The period codes are sorted before comparing, because the order in which _GL_Calendar is
        ' read back is not relied on.
        Assert.Equal({"202601", "202602"}, typRead._GL_Calendar.Select(Function(p) p.GLPeriod).OrderBy(Function(p) p).ToArray())
        ' A January date is checked against the receipts status, which is open there, so the date
        ' is allowed.
        Assert.False(clsGL_ValidatePeriod.IsClosePeriod(#1/20/2026#, eGLPeriodStatusField.DebtorsReceiptsStatus, "cash receipt", typConnection))
        ' In February only receipts are closed, so an invoicing date that month is still allowed.
        Assert.False(clsGL_ValidatePeriod.IsClosePeriod(#2/10/2026#, eGLPeriodStatusField.DebtorsInvoicingStatus, "invoice", typConnection))
        ' The message history is checked here, before the closed-period call. The following check
        ' shows that a refusal does post a message.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' February's receipts status is the closed ID, so IsClosePeriod returns True and posts the
        ' message keyed clsGLValidatePeriod_2.
        Assert.True(clsGL_ValidatePeriod.IsClosePeriod(#2/10/2026#, eGLPeriodStatusField.DebtorsReceiptsStatus, "cash receipt", typConnection))
        Assert.Contains("clsGLValidatePeriod_2", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
