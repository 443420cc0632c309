''' <summary>Finance, tax: the BAS calendar, manual BAS entries and the BAS detail of documents, withholding tax forms; on the stand-in database.</summary>
Public Class TaxTests

    ''' <summary>
    ''' Saves BAS year 2026 with three open monthly periods, January to March, through clsBAS_Calendar.InsertCalendar, read back with their IDs;
    ''' the BAS_PERIOD_STATUS parameters (open, closed) come first. Returns the year.
    ''' </summary>
    Friend Shared Function AddBASQuarter(ByVal typConnection As clsConnectionVars) As cls_FMS_BAS_Year
        ' Finds the status Param whose NumField1 is 1 and uses it as the open status for all three
        ' periods.
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "BAS_PERIOD_STATUS", 1, ManageParameters.ReturnTypes.NumField1)
        ' NoOfPeriods matches the three calendar rows below.
        Dim typYear As New cls_FMS_BAS_Year With {.Name = "2026", .StartDate = #1/1/2026#, .EndDate = #3/31/2026#, .NoOfPeriods = 3, .Active = 1}
        typYear.BAS_Calendar = {New cls_FMS_BAS_Calendar With {.BASPeriod = "202601", .PeriodName = "January", .PeriodShortName = "Jan", .PeriodStartDate = #1/1/2026#, .PeriodEndDate = #1/31/2026#, .PeriodStatusID = lOpenID},
                                New cls_FMS_BAS_Calendar With {.BASPeriod = "202602", .PeriodName = "February", .PeriodShortName = "Feb", .PeriodStartDate = #2/1/2026#, .PeriodEndDate = #2/28/2026#, .PeriodStatusID = lOpenID},
                                New cls_FMS_BAS_Calendar With {.BASPeriod = "202603", .PeriodName = "March", .PeriodShortName = "Mar", .PeriodStartDate = #3/1/2026#, .PeriodEndDate = #3/31/2026#, .PeriodStatusID = lOpenID}}
        ' On failure the handler's message history becomes the assertion message.
        Assert.True(clsBAS_Calendar.InsertCalendar(typYear, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' Read back to pick up the database IDs, sorted by start date so indexes 0 to 2 are
        ' January to March; the tests use index 2 for March.
        typYear.BAS_Calendar = clsBAS_Calendar.GetFMS_BAS_CalendarByYearID(typYear.ID, typConnection).OrderBy(Function(typPeriod) typPeriod.PeriodStartDate).ToArray()
        Return typYear
    End Function

    <Fact>
    Public Sub BASCalendarIsSavedAndADateFindsItsOpenPeriod()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typYear As cls_FMS_BAS_Year = AddBASQuarter(typConnection)

        Dim typPeriods() As cls_FMS_BAS_Calendar = clsBAS_Calendar.GetFMS_BAS_CalendarByYearID(typYear.ID, typConnection)
        Assert.Equal(3, typPeriods.Length)
        Assert.Equal("2026", clsBAS_Calendar.GetFinancialYear(typYear.ID, typConnection).Name)
        Dim typPeriod As cls_FMS_BAS_Calendar = Nothing
        ' A mid-February afternoon falls inside February's period, and the found period comes back
        ' through the ByRef typPeriod.
        Assert.True(clsBAS_Calendar.GetBASPeriod(#2/14/2026 3:00:00 PM#, typPeriod, True, typConnection))
        Assert.Equal("202602", typPeriod.BASPeriod)
        ' A closed February gives the next open period, March.
        Dim lClosedID As Long = clsParamVar.GetClass(typConnection, "BAS_PERIOD_STATUS", ManageParameters.ReturnTypes.Code, "CLOSED").ID
        ' GetSQL_UpdateStatus only builds the SQL, so the test runs it itself.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsBAS_Calendar.GetSQL_UpdateStatus(typPeriod.ID, lClosedID, typConnection)))
        ' The same date now gives March once February is closed.
        Assert.True(clsBAS_Calendar.GetBASPeriod(#2/14/2026#, typPeriod, True, typConnection))
        Assert.Equal("202603", typPeriod.BASPeriod)
        ' A date after the year's last period finds nothing, and the call returns False.
        Assert.False(clsBAS_Calendar.GetBASPeriod(#4/1/2026#, typPeriod, True, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManualBASEntryIsNumberedAndWritesItsBASDetail()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typYear As cls_FMS_BAS_Year = AddBASQuarter(typConnection)
        Dim lG11ID As Long = clsBASCategory.GetBASCategoryID(eBASCategories.G11, typConnection)
        Dim lManualDocID As Long = clsParamVar.GetClass(typConnection, "BAS_DOCUMENT_TYPE", ManageParameters.ReturnTypes.Code, "MANUAL").ID
        ' Index 2 is March; 110 gross is 100 net plus 10 GST.
        Dim typEntry As New cls_FMS_BAS_ManualEntry With {.BASPeriodID = typYear.BAS_Calendar(2).ID, .BASCategoryID = lG11ID, .DocTypeID = lManualDocID,
            .DocNo = "R-77", .DocDate = #3/9/2026#, .RefCode = "OFF", .RefName = "Office Supplies", .Description = "Stationery",
            .GrossAmount = 110, .NetAmount = 100, .GSTAmount = 10}

        Assert.True(clsManualBAS.SaveManualBAS(typEntry, False, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The only entry saved is the highest ID.
        Dim lEntryID As Long = typConnection.dbcConnector.GetDataTable("SELECT MAX([ID]) FROM [FMS_BAS_ManualEntry]").Rows(0)(0)
        Dim typRead As cls_FMS_BAS_ManualEntry = clsManualBAS.GetFMS_BAS_ManualEntry(lEntryID, typConnection)
        ' The first manual entry is numbered MB0001.
        Assert.Equal("MB0001", typRead.BASNo)
        Assert.Equal("Office Supplies", typRead.RefName)
        Assert.Equal(110.0, typRead.GrossAmount)
        ' The detail is found by document type and entry ID, and must carry the entry's category,
        ' period and GST.
        Dim typDetail As cls_FMS_BAS_Detail = clsBASDetail.GetFMS_BAS_Detail(lManualDocID, lEntryID, typConnection)
        Assert.Equal(lG11ID, typDetail.BASCategoryID)
        Assert.Equal(typYear.BAS_Calendar(2).ID, typDetail.BASPeriodID)
        Assert.Equal(10.0, typDetail.GSTAmount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WithholdingTaxFormIsNumberedFoundByItsPaymentAndDeletedWithIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' No number is given; with _AutoWTFormNumber set to Yes the insert is expected to assign
        ' WT0001.
        Dim typForm As New cls_FMS_WithholdingTaxForm With {.RefType = eWTReferenceType.Creditor_Payment, .RefID = 41, .TaxID = "0105551234567", .CompBranch = "00000", ._AutoWTFormNumber = DBConnector.YesNoType.Yes}

        Assert.True(clsWithholdingTaxForm.InsertFMS_WithholdingTaxForm(typForm, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_FMS_WithholdingTaxForm = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(eWTReferenceType.Creditor_Payment, 41, typConnection)
        Assert.Equal("WT0001", typRead.WTFormNumber)
        Assert.Equal("0105551234567", typRead.TaxID)
        ' Cancelling keeps the row and sets Cancelled, which is why it can still be read by ID.
        Assert.True(clsWithholdingTaxForm.CancelWithholdingTaxForm(41, eWTReferenceType.Creditor_Payment, typConnection))
        Assert.Equal(DBConnector.YesNoType.Yes, clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(typRead.ID, typConnection).Cancelled)
        ' A deleted form is no longer the payment's form, and its number is free again.
        Assert.True(clsWithholdingTaxForm.DeleteWithholdingTaxForm(41, eWTReferenceType.Creditor_Payment, typConnection))
        ' After deletion the lookup returns an object with ID 0, not Nothing.
        Assert.Equal(0L, clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(eWTReferenceType.Creditor_Payment, 41, typConnection).ID)
        ' A different payment gets WT0001 again, so the deleted form's number is reused.
        Assert.True(clsWithholdingTaxForm.InsertFMS_WithholdingTaxForm(New cls_FMS_WithholdingTaxForm With {.RefType = eWTReferenceType.Prompt_Payment, .RefID = 42, ._AutoWTFormNumber = DBConnector.YesNoType.Yes}, typConnection))
        Assert.Equal("WT0001", clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(eWTReferenceType.Prompt_Payment, 42, typConnection).WTFormNumber)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManualTaxEntryIsNumberedWithATaxDetailForItsTaxedAndItsTaxFreePart()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' 107 gross is 100 net plus 7 tax at 7 percent; a further 20 is tax free under code 12.
        Dim typEntry As New cls_ThaiTax_ManualEntry With {.GLPeriodID = 3, .TaxCategory = 1, .TaxCodeID = 11, .GrossAmount = 107, .NetAmount = 100, .TaxAmount = 7, .Percentage = 7,
            .TaxFreeAmount = 20, .TaxFreeCodeID = 12, .DocTypeID = 5, .DocNo = "TAX-31", .DocDate = #3/14/2026#, .RefCode = "C001", .RefName = "Bolt Supplies", .Description = "Import duty", .UserID = 3, .LastUpdated = #3/14/2026 10:00:00 AM#}

        Assert.True(clsThaiTax_ManualEntry.SaveManualTax(typEntry, False, typConnection))

        Dim typRead As cls_ThaiTax_ManualEntry = clsThaiTax_ManualEntry.GetThaiTax_ManualEntry(" WHERE [ManualTaxNo] = 'MT0001'", typConnection)
        Assert.Equal("TAX-31", typRead.DocNo)
        Assert.Equal(107.0, typRead.GrossAmount)
        Dim dtaDetails As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID], [TaxCodeID], [GrossAmount], [TaxAmount], [DocID] FROM [ThaiTax_Detail] ORDER BY [ID]")
        ' Two detail rows in ID order: the taxed part under code 11 and the tax-free part under
        ' code 12.
        Assert.Equal({11L, 12L}, dtaDetails.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("TaxCodeID"))).ToArray())
        Assert.Equal({7D, 0D}, dtaDetails.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("TaxAmount"))).ToArray())
        ' Both detail rows point to the entry through DocID.
        Assert.True(dtaDetails.Rows.Cast(Of DataRow).All(Function(r) CLng(r("DocID")) = typRead.ID))
        ' The tax-free part is marked not claimable.
        Dim lDetailID As Long = CLng(dtaDetails.Rows(1)("ID"))
        Assert.True(clsThaiTax_Detail.Update_Claimable(lDetailID, DBConnector.YesNoType.No, typConnection))
        Assert.Equal(DBConnector.YesNoType.No, clsThaiTax_Detail.GetThaiTax_Detail(lDetailID, typConnection).Claimable)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PayrollJournalEntersItsWagesInTheBASAndCancellingTakesThemOut()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typYear As cls_FMS_BAS_Year = AddBASQuarter(typConnection)
        Dim lProfitAndLossID As Long = AddParam(typConnection, "ACCOUNT_TYPE", "PL", 2)
        Dim lWagesID As Long = LedgerTests.AddGLAccount(typConnection, "6500", lProfitAndLossID)
        ' The bank account has no PAYROLL_BAS row, so it has no payroll category.
        Dim lBankID As Long = LedgerTests.AddGLAccount(typConnection, "1000", lProfitAndLossID)
        Dim lCategoryID As Long = clsBASCategory.GetBASCategoryID(eBASCategories.G11, typConnection)
        ' NumField1 links the wages account and NumField2 holds its BAS category.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2]) VALUES ('PAYROLL_BAS', 'WAGES', 'Wages', @AccountID, @CategoryID)",
                                                       New Hashtable From {{"@AccountID", lWagesID}, {"@CategoryID", lCategoryID}}))
        Dim typJournal As New cls_FMS_JournalHeader With {.JournalNo = "GJ0007", .JournalDescription = "March payroll", .JournalDate = #3/31/2026#, .JournalReference = "", .CreatedByID = 3}
        ' The lines balance, +5000 to wages and -5000 to the bank.
        typJournal.JournalDetail = {New cls_FMS_JournalDetail With {.GL_AccountID = lWagesID, .Amount = 5000, .Description = "Wages"},
                                    New cls_FMS_JournalDetail With {.GL_AccountID = lBankID, .Amount = -5000, .Description = "Bank"}}
        Dim excError As Exception = Nothing

        ' SaveManualBAS runs inside a transaction that the caller opens and commits; excError
        ' receives any exception.
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsPayroll_BAS.SaveManualBAS(typJournal, excError, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())

        ' Only the wages line has a payroll BAS category; a profit and loss account's amount enters with its sign turned.
        Dim typEntry As cls_FMS_BAS_ManualEntry = clsManualBAS.GetFMS_BAS_ManualEntry(CLng(typConnection.dbcConnector.GetDataTable("SELECT MAX([ID]) FROM [FMS_BAS_ManualEntry]").Rows(0)(0)), typConnection)
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BAS_ManualEntry]").Rows.Count)
        ' The DocNo is "Payroll Journal No. " followed by the JournalNo.
        Assert.Equal("Payroll Journal No. GJ0007", typEntry.DocNo)
        ' The 5000 wages amount enters as -5000, and the bank line adds nothing.
        Assert.Equal(-5000.0, typEntry.GrossAmount)
        Assert.Equal(lCategoryID, typEntry.BASCategoryID)
        ' The journal date falls in March, index 2.
        Assert.Equal(typYear.BAS_Calendar(2).ID, typEntry.BASPeriodID)
        Assert.True(clsPayroll_BAS.CancelManualBAS(typJournal, typConnection))
        Assert.Empty(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BAS_ManualEntry]").Rows)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PayrollJournalWhoseDescriptionWasEditedAfterSavingStillTakesItsBASEntriesOut()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Only the year's periods are needed here, so its return value is not kept.
        AddBASQuarter(typConnection)
        Dim lWagesID As Long = LedgerTests.AddGLAccount(typConnection, "6500", AddParam(typConnection, "ACCOUNT_TYPE", "PL", 2))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2]) VALUES ('PAYROLL_BAS', 'WAGES', 'Wages', @AccountID, @CategoryID)",
                                                       New Hashtable From {{"@AccountID", lWagesID}, {"@CategoryID", clsBASCategory.GetBASCategoryID(eBASCategories.G11, typConnection)}}))
        Dim typJournal As New cls_FMS_JournalHeader With {.JournalNo = "GJ0008", .JournalDescription = "March payroll", .JournalDate = #3/31/2026#, .JournalReference = "", .CreatedByID = 3}
        typJournal.JournalDetail = {New cls_FMS_JournalDetail With {.GL_AccountID = lWagesID, .Amount = 5000, .Description = "Wages"}}
        Dim excError As Exception = Nothing
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsPayroll_BAS.SaveManualBAS(typJournal, excError, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BAS_ManualEntry]").Rows.Count)

        ' The description changes after saving, and the cancel must still find the entry, so it
        ' cannot match on JournalDescription.
        typJournal.JournalDescription = "March payroll, corrected"
        Assert.True(clsPayroll_BAS.CancelManualBAS(typJournal, typConnection))

        Assert.Empty(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BAS_ManualEntry]").Rows)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
