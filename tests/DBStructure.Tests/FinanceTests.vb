''' <summary>Finance: the GL calendar, debtors, creditors, tax and GL journals, on the stand-in database.</summary>
Public Class FinanceTests

    ''' <summary>Saves one period of the GL calendar with every status set to lStatusID.</summary>
    Private Shared Sub AddPeriod(ByVal typConnection As clsConnectionVars, ByVal sGLPeriod As String, ByVal dteStart As Date, ByVal dteEnd As Date, ByVal lStatusID As Long)
        ' Builds one calendar row in year 1, using the period code as its name and short name too,
        ' and gives the ledger and every debtor and creditor status the same ID, so one call makes
        ' a period open or closed throughout; tests that need a subledger status to differ change
        ' it afterwards with SQL.
        Dim typPeriod As New cls_FMS_GL_Calendar With {.YearID = 1, .GLPeriod = sGLPeriod, .PeriodStartDate = dteStart, .PeriodEndDate = dteEnd,
            .PeriodName = sGLPeriod, .PeriodShortName = sGLPeriod, .PeriodStatusID = lStatusID, .DebtorsReceiptsStatusID = lStatusID,
            .DebtorsInvoicingStatusID = lStatusID, .CreditorsInvoicesStatusID = lStatusID, .CreditorsPaymentsStatusID = lStatusID,
            .CreditorStatusID = lStatusID, .DebtorStatusID = lStatusID}
        ' The insert is checked here so a failed save stops the test at once instead of showing up
        ' later as a missing period.
        Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(typPeriod, typConnection))
    End Sub

    <Fact>
    Public Sub GLPeriodOfADateIsFoundAndAClosedPeriodGivesTheNextOpenOne()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The open and closed status IDs are looked up from the GL_PERIOD_STATUS parameters by
        ' enum value, so the test follows the IDs this database holds.
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.OPEN, ManageParameters.ReturnTypes.NumField1)
        Dim lClosedID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.CLOSED, ManageParameters.ReturnTypes.NumField1)
        ' Three consecutive periods: the first closed, the next two open.
        AddPeriod(typConnection, "202601", #1/1/2026#, #1/31/2026#, lClosedID)
        AddPeriod(typConnection, "202602", #2/1/2026#, #2/28/2026#, lOpenID)
        AddPeriod(typConnection, "202603", #3/1/2026#, #3/31/2026#, lOpenID)

        Dim typPeriod As cls_FMS_GL_Calendar = Nothing
        ' With the open test on, a date inside the closed first period moves on to the next open
        ' period, the second one; the whole row is loaded into the ByRef typPeriod, including its
        ' end date.
        Assert.True(clsGL_CalendarFunction.GetGLPeriodID(#1/15/2026#, typPeriod, True, typConnection))
        Assert.Equal("202602", typPeriod.GLPeriod)
        Assert.Equal(#2/28/2026#, typPeriod.PeriodEndDate)
        ' Without the open test the period holding the date is found, whatever its status.
        Assert.Equal("202601", clsGL_CalendarFunction.GetGLPeriod(#1/31/2026#, False, typConnection))
        ' A date on the first day of a period falls in that period, and the line above shows the
        ' same for the last day of a period.
        Assert.Equal("202603", clsGL_CalendarFunction.GetGLPeriod(#3/1/2026#, True, typConnection))
        ' No period after the last one.
        Assert.False(clsGL_CalendarFunction.GetGLPeriodID(#4/1/2026#, typPeriod, True, typConnection))
        Assert.Equal(0L, typPeriod.ID)
        ' Errors are reported through the connection's message handler, so each test ends by
        ' checking its history is empty, in addition to the True results.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A connection whose ADDRESS preferences switch automatic geocoding off, so saving a debtor's addresses calls no geocoder.</summary>
    Friend Shared Function ConnectWithoutGeocoding() As clsConnectionVars
        ' Inserts an ADDRESS-group client preference DO_NOT_AUTOMATICALLY_GEOCODE defaulting to
        ' Yes on a new connection; it must run before any debtor or creditor with addresses is
        ' saved.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The group ID is found by its code in the CLIENT_PREFERENCES_GROUPNAME parameters, and
        ' the Yes ID from this database's yes/no values.
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        Dim colParameters As New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)", colParameters))
        Return typConnection
    End Function

    <Fact>
    Public Sub InsertedDebtorIsFoundWithItsAddressAndTelephone()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        ' A TRADING_TERMS parameter coded 30D is added and its ID used as the debtor's terms.
        Dim lTermsID As Long = AddParam(typConnection, "TRADING_TERMS", "30D", 30)
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D001", .DebtorName = "Acme Stores", .TermsID = lTermsID, .CreditLimit = 5000, .Active = 1, .DateOpened = #3/2/2026#}
        typDebtor.PostalAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
        typDebtor.OperationalAddress = New cls_Address With {.Address = "9 Dock Road", .Suburb = "Springfield", .Postcode = "2000"}
        ' One telephone number, marked as the default.
        typDebtor.TelephoneNumbers = {New cls_Telephone With {.TelephoneNo = "02 9999 0000", .IsDefault = 1}}

        ' InsertDebtor saves the addresses and telephone with the debtor and writes the new ID
        ' into typDebtor; GetDebtor then builds a separate object from the stored rows, so the
        ' checks below test what was saved.
        Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection))
        Dim typRead As cls_Debtor = clsDebtor.GetDebtor(typDebtor.ID, typConnection)

        Assert.True(typDebtor.ID > 0)
        Assert.Equal("Acme Stores", typRead.DebtorName)
        Assert.Equal(5000.0, typRead.CreditLimit)
        Assert.Equal(#3/2/2026#, typRead.DateOpened)
        ' Only TermsID was set; _TradingTerms is filled on read from that ID, which is why its
        ' code comes back as 30D.
        Assert.Equal("30D", typRead._TradingTerms.Code)
        Assert.Equal("9 Dock Road", typRead.OperationalAddress.Address)
        ' Assert.Single checks that exactly one telephone was stored and returns it.
        Assert.Equal("02 9999 0000", Assert.Single(typRead.TelephoneNumbers).TelephoneNo)
        ' The code is taken; the debtor's own row does not count against itself.
        Assert.True(clsDebtor.IsExist_Debtor("D001", typConnection))
        Assert.False(clsDebtor.IsExist_Debtor("D001", typConnection, typDebtor.ID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub InsertedCreditorIsFoundWithItsEmailAndTaxType()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        ' A tax type whose FlagField1 is set is exempt: its creditors attract no tax.
        Dim lExemptID As Long = AddParam(typConnection, "TAX_TYPE", "EXEMPT", 0, 1)
        ' The creditor carries a tax type ID, bank details and an account number, all saved by
        ' InsertCreditor.
        Dim typCreditor As New cls_Creditor With {.Code = "C001", .Name = "Paper Mills", .TaxTypeID = lExemptID, .BankName = "First Bank", .BSB = "062-000", .AccountNo = "1234567"}
        typCreditor.PostalAddress = New cls_Address With {.Address = "4 Mill Lane", .Suburb = "Riverton", .Postcode = "3000"}
        typCreditor.EmailAddresses = {New cls_Email With {.EmailAddress = "accounts@papermills.example", .IsDefault = 1}}

        ' InsertCreditor saves the postal address and the email list with the creditor and writes
        ' the new ID into typCreditor.
        Assert.True(clsCreditor.InsertCreditor(typCreditor, typConnection))
        Dim typRead As cls_Creditor = clsCreditor.GetCreditor(typCreditor.ID, typConnection)

        Assert.True(typCreditor.ID > 0)
        Assert.Equal("Paper Mills", typRead.Name)
        Assert.Equal("1234567", typRead.AccountNo)
        Assert.Equal("Riverton", typRead.PostalAddress.Suburb)
        Assert.Equal("accounts@papermills.example", Assert.Single(typRead.EmailAddresses).EmailAddress)
        ' _AttractsTax is never set on the creditor; it is worked out on read from the tax type,
        ' and the exempt flag gives No.
        Assert.Equal(DBConnector.YesNoType.No, typRead._AttractsTax)
        Assert.True(clsCreditor.IsExist_Creditor("C001", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DefaultTaxRateComesFromTheActiveBASDefaultAndTaxIsBackCalculatedFromATotal()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A TAX parameter coded GST with a rate of 10, then an active BAS_DEFAULT_TAX parameter
        ' whose value is that tax's ID.
        Dim lGSTID As Long = AddParam(typConnection, "TAX", "GST", 10)
        AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", lGSTID, enumParameterStatus.psACTIVE)
        ' The default tax is kept for the whole process; it is loaded again for this database.
        clsTax.GetDefaultTaxClass(typConnection)

        ' ID, rate and code all come from the default tax loaded above, so all three follow the
        ' active BAS row.
        Assert.Equal(lGSTID, clsTax.GetDefaultTaxID(typConnection))
        Assert.Equal(10D, clsTax.GetDefaultTaxRate(typConnection))
        Assert.Equal("GST", clsTax.GetDefaultTaxCode(typConnection))
        ' 110.00 including 10% holds 10.00 of tax.
        Assert.Equal(10D, clsTax.BackCalculateTaxfromTotal(110D, 10D, typConnection, 2))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SavedJournalIsNumberedAndItsLinesAreDistributedToTheGL()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.OPEN, ManageParameters.ReturnTypes.NumField1)
        AddPeriod(typConnection, "202603", #3/1/2026#, #3/31/2026#, lOpenID)
        ' Identity is read straight after AddPeriod so it gives the new calendar row's ID; any
        ' insert in between would change it.
        Dim lPeriodID As Long = typConnection.dbcConnector.Identity()
        ' The journal document type and the Entered review status are looked up so the saved rows
        ' can be checked against them.
        Dim lDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Journal, ManageParameters.ReturnTypes.NumField1)
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Entered, ManageParameters.ReturnTypes.NumField1)

        ' Two lines that balance, 250 and -250, under a header of 250 in the open March period.
        Dim typJournal As New cls_FMS_JournalHeader With {.JournalDescription = "Accrual", .Amount = 250, .GL_PeriodID = lPeriodID, .JournalDate = #3/15/2026#, .Active = DBConnector.YesNoType.Yes}
        typJournal.JournalDetail = {New cls_FMS_JournalDetail With {.JournalLineNo = 1, .GL_AccountID = 11, .Amount = 250, .Description = "Expense"},
                                    New cls_FMS_JournalDetail With {.JournalLineNo = 2, .GL_AccountID = 22, .Amount = -250, .Description = "Accrued"}}
        Dim typReverse As cls_FMS_JournalHeader = Nothing

        ' No reversal is asked for (False, reverse type 0), so typReverse is not used; SaveJournal
        ' numbers the journal, sets its review status, and writes the lines and their GL
        ' distribution.
        Assert.True(clsJournalFunction.SaveJournal(typJournal, typReverse, False, ICS_Enums.enumFormOpeningMode.New_Mode, #3/15/2026#, 0, typConnection))
        Dim typRead As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(typJournal.ID, typConnection)

        ' On an empty journal table the first number is J0001; the folio stays empty and the
        ' status is Entered.
        Assert.Equal("J0001", typRead.JournalNo)
        Assert.Equal("", typRead.FolioNo)
        Assert.Equal(lEnteredID, typRead.ReviewProcessStatusID)
        Assert.Equal(250.0, typRead.Amount)
        ' Ordered by GL_AccountID, row 0 is account 11 with 250 and row 1 is account 22 with -250.
        Dim dtaDistribution As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [Amount], [DocumentTypeID], [GL_PeriodID], [JournalLineID] FROM [FMS_DistributionDetail] WHERE [JournalHeaderID] = " & typJournal.ID & " ORDER BY [GL_AccountID]")
        Assert.Equal(2, dtaDistribution.Rows.Count)
        Assert.Equal(-250D, CDec(dtaDistribution.Rows(1)("Amount")))
        ' Each distribution row carries the journal document type, the period, and the ID of the
        ' journal line it came from.
        Assert.Equal(lDocTypeID, CLng(dtaDistribution.Rows(0)("DocumentTypeID")))
        Assert.Equal(lPeriodID, CLng(dtaDistribution.Rows(0)("GL_PeriodID")))
        ' The saved line IDs are written back into typJournal.JournalDetail, which is why the
        ' first line's ID matches the first distribution row.
        Assert.Equal(typJournal.JournalDetail(0).ID, CLng(dtaDistribution.Rows(0)("JournalLineID")))
        ' The next journal takes the next number.
        Dim typSecond As New cls_FMS_JournalHeader With {.JournalDescription = "Second", .GL_PeriodID = lPeriodID, .JournalDate = #3/16/2026#}
        ' An empty line list is accepted; a journal with no lines and no amount still saves and
        ' takes the next number.
        typSecond.JournalDetail = {}
        Assert.True(clsJournalFunction.SaveJournal(typSecond, typReverse, False, ICS_Enums.enumFormOpeningMode.New_Mode, #3/16/2026#, 0, typConnection))
        Assert.Equal("J0002", clsJournalHeader.GetFMS_JournalHeader(typSecond.ID, typConnection).JournalNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JournalWithCentsIsSavedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.OPEN, ManageParameters.ReturnTypes.NumField1)
        AddPeriod(typConnection, "202603", #3/1/2026#, #3/31/2026#, lOpenID)
        Dim lPeriodID As Long = typConnection.dbcConnector.Identity()
        Dim typJournal As New cls_FMS_JournalHeader With {.JournalDescription = "Accrual", .Amount = 12.5, .GL_PeriodID = lPeriodID, .JournalDate = #3/15/2026#, .Active = DBConnector.YesNoType.Yes}
        typJournal.JournalDetail = {New cls_FMS_JournalDetail With {.JournalLineNo = 1, .GL_AccountID = 11, .Amount = 12.5D, .Description = "Expense"},
                                    New cls_FMS_JournalDetail With {.JournalLineNo = 2, .GL_AccountID = 22, .Amount = -12.5D, .Description = "Accrued"}}
        ' The thread culture is switched to German, which writes decimals with a comma, and put
        ' back in Finally so other tests on this thread keep their culture.
        Dim cltCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' The message history is passed as the assertion message so a failed save shows what
            ' was logged.
            Assert.True(clsJournalFunction.SaveJournal(typJournal, Nothing, False, ICS_Enums.enumFormOpeningMode.New_Mode, #3/15/2026#, 0, typConnection), typConnection.chlHandler.GetMessageHistory())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cltCulture
        End Try

        ' Reading back 12.5 for the header and both lines shows the amounts reached the database
        ' unchanged, so their conversion for the database does not depend on the thread's decimal
        ' separator.
        Assert.Equal(12.5, clsJournalHeader.GetFMS_JournalHeader(typJournal.ID, typConnection).Amount)
        Assert.Equal({12.5D, -12.5D}, typConnection.dbcConnector.GetDataTable("SELECT [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & typJournal.ID & " ORDER BY [JournalLineNo]").Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Amount"))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JournalToReverseIsSavedOnlyWithAPeriodToReverseItIn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.OPEN, ManageParameters.ReturnTypes.NumField1)
        AddPeriod(typConnection, "202603", #3/1/2026#, #3/31/2026#, lOpenID)
        Dim lPeriodID As Long = typConnection.dbcConnector.Identity()
        ' The reverse journal type ID is passed along with the reverse flag set to True.
        Dim lReverseTypeID As Long = clsParamVar.GetID(typConnection, "JOURNAL_TYPE", eJournalType.ReverseJournal, ManageParameters.ReturnTypes.NumField1)
        Dim typJournal As New cls_FMS_JournalHeader With {.JournalDescription = "Accrual", .Amount = 250, .GL_PeriodID = lPeriodID, .JournalDate = #3/15/2026#, .Active = DBConnector.YesNoType.Yes}
        typJournal.JournalDetail = {New cls_FMS_JournalDetail With {.JournalLineNo = 1, .GL_AccountID = 11, .Amount = 250, .Description = "Expense"},
                                    New cls_FMS_JournalDetail With {.JournalLineNo = 2, .GL_AccountID = 22, .Amount = -250, .Description = "Accrued"}}
        Dim typReverse As cls_FMS_JournalHeader = Nothing

        ' No period follows March: neither the journal nor its reversal is saved.
        Assert.False(clsJournalFunction.SaveJournal(typJournal, typReverse, True, ICS_Enums.enumFormOpeningMode.New_Mode, #3/15/2026#, lReverseTypeID, typConnection))
        ' The failed save leaves no journal header at all, so neither the journal nor a partial
        ' reversal is stored.
        Assert.Empty(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_JournalHeader]").Rows)
        ' With April open, the reversal takes the lines back out on its first day.
        AddPeriod(typConnection, "202604", #4/1/2026#, #4/30/2026#, lOpenID)
        Dim lAprilID As Long = typConnection.dbcConnector.Identity()
        ' The same journal object is saved again after the failed attempt, and now succeeds.
        Assert.True(clsJournalFunction.SaveJournal(typJournal, typReverse, True, ICS_Enums.enumFormOpeningMode.New_Mode, #3/15/2026#, lReverseTypeID, typConnection))
        ' The reversal is handed back through the ByRef typReverse, which is how its ID is found.
        Dim typRead As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(typReverse.ID, typConnection)
        ' The reversal is in April on April's first day and points back to the original journal
        ' through ReverseJournalReferenceID.
        Assert.Equal((lAprilID, #4/1/2026#, typJournal.ID), (typRead.GL_PeriodID, typRead.JournalDate, typRead.ReverseJournalReferenceID))
        ' The reversal's lines are the original ones with their signs flipped, in the same line
        ' order: 250 becomes -250 and -250 becomes 250.
        Assert.Equal({-250D, 250D}, typConnection.dbcConnector.GetDataTable("SELECT [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & typReverse.ID & " ORDER BY [JournalLineNo]").Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Amount"))).ToArray())
    End Sub

    <Fact>
    Public Sub JournalSavedWithItsReversalKeepsItsOwnLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.OPEN, ManageParameters.ReturnTypes.NumField1)
        AddPeriod(typConnection, "202603", #3/1/2026#, #3/31/2026#, lOpenID)
        Dim lPeriodID As Long = typConnection.dbcConnector.Identity()
        AddPeriod(typConnection, "202604", #4/1/2026#, #4/30/2026#, lOpenID)
        Dim lReverseTypeID As Long = clsParamVar.GetID(typConnection, "JOURNAL_TYPE", eJournalType.ReverseJournal, ManageParameters.ReturnTypes.NumField1)
        Dim typJournal As New cls_FMS_JournalHeader With {.JournalDescription = "Accrual", .Amount = 250, .GL_PeriodID = lPeriodID, .JournalDate = #3/15/2026#, .Active = DBConnector.YesNoType.Yes}
        typJournal.JournalDetail = {New cls_FMS_JournalDetail With {.JournalLineNo = 1, .GL_AccountID = 11, .Amount = 250, .Description = "Expense"},
                                    New cls_FMS_JournalDetail With {.JournalLineNo = 2, .GL_AccountID = 22, .Amount = -250, .Description = "Accrued"}}
        Dim typReverse As cls_FMS_JournalHeader = Nothing

        ' Both periods are open this time, so the journal and its reversal are saved in one call.
        Assert.True(clsJournalFunction.SaveJournal(typJournal, typReverse, True, ICS_Enums.enumFormOpeningMode.New_Mode, #3/15/2026#, lReverseTypeID, typConnection))

        ' The journal still holds its own lines as saved, not the reversal's negated ones.
        Assert.Equal({(250D, typJournal.ID), (-250D, typJournal.ID)}, typJournal.JournalDetail.Select(Function(l) (l.Amount, l.JournalHeaderID)).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub InactiveBASDefaultGivesNoDefaultTax()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGSTID As Long = AddParam(typConnection, "TAX", "GST", 10)
        ' The BAS default row is added with status 0 instead of psACTIVE.
        AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", lGSTID, 0)

        ' With no active BAS row there is no default tax, and the ID is 0 rather than an error.
        Assert.Equal(0L, clsTax.GetDefaultTaxID(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub EachSubledgerPicksItsOwnOpenPeriod()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.OPEN, ManageParameters.ReturnTypes.NumField1)
        Dim lClosedID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.CLOSED, ManageParameters.ReturnTypes.NumField1)
        ' Both periods start fully open; the SQL below then closes only debtor receipts in
        ' January.
        AddPeriod(typConnection, "202601", #1/1/2026#, #1/31/2026#, lOpenID)
        AddPeriod(typConnection, "202602", #2/1/2026#, #2/28/2026#, lOpenID)
        ' January's debtor receipts are closed while the ledger itself is still open.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_GL_Calendar] SET [DebtorsReceiptsStatusID] = @Closed WHERE [GLPeriod] = '202601'", New Hashtable From {{"@Closed", lClosedID}}))

        Dim typPeriod As cls_FMS_GL_Calendar = Nothing
        ' The last argument chooses which status column decides whether a period is open; by the
        ' ledger status, January holds the date and is open.
        Assert.True(clsGL_CalendarFunction.GetGLPeriodID(#1/20/2026#, typPeriod, True, typConnection, eGLPeriodStatusField.PeriodStatus))
        Assert.Equal("202601", typPeriod.GLPeriod)
        ' By the debtor receipts status January is closed, so the lookup moves on to February.
        Assert.True(clsGL_CalendarFunction.GetGLPeriodID(#1/20/2026#, typPeriod, True, typConnection, eGLPeriodStatusField.DebtorsReceiptsStatus))
        Assert.Equal("202602", typPeriod.GLPeriod)
        ' January's receipts status is still closed after the lookups, so finding a period changes
        ' no status.
        Assert.Equal(lClosedID, clsGL_Calendar.GetFMS_GL_Calendar(" WHERE [GLPeriod] = '202601'", typConnection).DebtorsReceiptsStatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PostingsAddToTheDebtorsStoredBalanceAndAMissingDebtorIsEmpty()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        ' The balance given at insert, 1000, is stored as the starting value.
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D002", .DebtorName = "Corner Deli", .CurrentBalance = 1000}
        Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection))

        ' Each posting adds to the value stored at that moment, so postings in one batch all count.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsDebtor.GetSQL_Update_DebtorCurrentBalance(typDebtor.ID, 250, typConnection) &
                                                       clsDebtor.GetSQL_Update_DebtorCurrentBalance(typDebtor.ID, -125.5, typConnection)))

        ' 1000 + 250 − 125.5 = 1124.5, so both statements in the one batch were applied.
        Assert.Equal(1124.5, clsDebtor.GetDebtor(typDebtor.ID, typConnection, True).CurrentBalance)
        ' An ID with no debtor gives an empty debtor with ID 0 rather than Nothing, and logs no
        ' message.
        Assert.Equal(0L, clsDebtor.GetDebtor(typDebtor.ID + 1, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DebtorAndCreditorKeepTheirGLAccountsAndHowTheyAreSentDocuments()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        ' The location and GL accounts come from the ledger tests' helpers, which return the new
        ' IDs.
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        Dim lSalesID As Long = LedgerTests.AddGLAccount(typConnection, "4000")
        Dim lExpenseID As Long = LedgerTests.AddGLAccount(typConnection, "6100")
        ' The mailing type and invoice method IDs are looked up from their parameters for the
        ' comms rows.
        Dim lInvoicesID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", 1, ManageParameters.ReturnTypes.NumField1)
        Dim lEmailID As Long = clsParamVar.GetID(typConnection, "INVOICE_METHOD", eInvoiceMethod.Email, ManageParameters.ReturnTypes.NumField1)
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D010", .DebtorName = "Harbour Cafe"}
        ' The GL account and comms lists are set before the insert and saved along with the
        ' debtor.
        typDebtor.DebtorGLAccounts = {New cls_DebtorGLAccount With {.GLAccountID = lSalesID, .GLLocationID = lLocationID}}
        typDebtor.DebtorCommsDetails = {New cls_DebtorCommsDetails With {.ExportMailingTypeID = lInvoicesID, .DeliveryMethodID = lEmailID}}
        Dim typCreditor As New cls_Creditor With {.Code = "C010", .Name = "Fresh Produce"}
        typCreditor.CreditorGLAccounts = {New cls_CreditorGLAccount With {.GLAccountID = lExpenseID, .GLLocationID = lLocationID}}
        typCreditor.CreditorCommsDetails = {New cls_CreditorCommsDetails With {.ExportMailingTypeID = lInvoicesID, .DeliveryMethodID = lEmailID}}

        ' The message history is passed as the assertion message so a failed insert shows what was
        ' logged.
        Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection), typConnection.chlHandler.GetMessageHistory())
        Assert.True(clsCreditor.InsertCreditor(typCreditor, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typDebtorGL As cls_DebtorGLAccount = Assert.Single(clsDebtorGLAccount.GetDebtorGLAccounts(typDebtor.ID, typConnection))
        Assert.Equal(lSalesID, typDebtorGL.GLAccountID)
        ' Only the account ID was saved; _GLAccount is filled on read with the account's code,
        ' 4000.
        Assert.Equal("4000", typDebtorGL._GLAccount)
        ' GetDebtorCommsDetails takes a WHERE clause and returns one row's details.
        Assert.Equal(lEmailID, clsDebtorCommsDetails.GetDebtorCommsDetails(" WHERE [DebtorID] = " & typDebtor.ID, typConnection).DeliveryMethodID)
        Assert.Equal(lExpenseID, Assert.Single(clsCreditorGLAccount.GetCreditorGLAccounts(typCreditor.ID, typConnection)).GLAccountID)
        Assert.Equal(lInvoicesID, clsCreditorCommsDetails.GetCreditorCommsDetails(" WHERE [CreditorID] = " & typCreditor.ID, typConnection).ExportMailingTypeID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DeliveryChargeAccountAddedToACopiedDebtorIsNotAddedToTheOriginal()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D001"}
        ' A new debtor already has a delivery charge account list to add to.
        typDebtor._typDeliveryChargeAccounts.Add(New cls_DeliveryChargeAccount With {.ChargeAccountID = 11})

        ' Clone takes the connection and returns a separate debtor.
        Dim typCopy As cls_Debtor = typDebtor.Clone(typConnection)
        typCopy._typDeliveryChargeAccounts.Add(New cls_DeliveryChargeAccount With {.ChargeAccountID = 12})

        ' The original still has only its own account, so the copy's list is a separate list and
        ' not the same one shared.
        Assert.Equal({11L}, typDebtor._typDeliveryChargeAccounts.Select(Function(a) a.ChargeAccountID).ToArray())
        Assert.Equal({11L, 12L}, typCopy._typDeliveryChargeAccounts.Select(Function(a) a.ChargeAccountID).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
