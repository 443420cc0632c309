' xUnit facts that each open a test database connection, seed rows, call one shared-class method
' the way its callers do, then read the rows back and check the outcome. Seeding goes through the
' Add helper or through the classes' own insert methods. The connection from TestDatabase.Connect
' carries two things every test relies on: the connector, which runs SQL and reports identities
' and transaction state, and chlHandler, whose message history must be empty or hold exactly the
' one expected message. Grid tests put the grid on a shown Form before binding it. Tests that set
' process-wide state put it back in a Finally block.
Imports System.Windows.Forms

''' <summary>
''' The shared classes' public calls, each run from its own call as its callers make it: service charge and equipment
''' property lines edited singly, exchange rates read back, company information written directly, stored statements' notes,
''' record locks of a client session, the saved message, cycle count runs stopped part-way, the telephone and opening-hours
''' grids and clearing planned batches.
''' </summary>
Public Class SharedClassSingleCallsTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        ' The null-conditional operator makes the failure text Nothing, rather than throwing, when
        ' the connector has no recorded error.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub AServiceChargeLineIsAddedFoundAndChangedOnItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The line's ChargeTypeID points at this new CHARGE_TYPE parameter, so the read below can
        ' return its code, "HANDLING", in _ChargeTypeCode.
        Dim lHandlingID As Long = TestDatabase.AddParam(typConnection, "CHARGE_TYPE", "HANDLING", 0)
        Dim typLine As New cls_WMS_ServiceChargeLine With {.ServiceChargeID = 4, .ChargeTypeID = lHandlingID, .ChargeQuantity = 10, .ChargeRate = 5, .LineTotal = 50, .Notes = "Handling"}

        Assert.True(clsServiceChargeLine.InsertWMS_ServiceChargeLine(typLine, typConnection))
        ' The filter is passed as raw SQL text with a leading space, to be added after the class's
        ' own select.
        Dim typRead As cls_WMS_ServiceChargeLine = clsServiceChargeLine.GetWMS_ServiceChargeLine(" WHERE [ServiceChargeID] = 4", typConnection)
        Assert.Equal("HANDLING", typRead._ChargeTypeCode)
        typRead.ChargeQuantity = 12
        typRead.LineTotal = 60
        Assert.True(clsServiceChargeLine.UpdateWMS_ServiceChargeLine(typRead, typConnection))

        ' Here ID carries the table name, so the filter stays unambiguous even if the class's
        ' select brings in another table with an ID column.
        typRead = clsServiceChargeLine.GetWMS_ServiceChargeLine(" WHERE WMS_ServiceChargeLine.[ID] = " & typRead.ID, typConnection)
        ' Joining the values into one string lets a single assertion show all of them when it
        ' fails. Notes still reading "Handling" shows that the update kept a field it was not
        ' asked to change.
        Assert.Equal("12 60 Handling", typRead.ChargeQuantity & " " & typRead.LineTotal & " " & typRead.Notes)
        ' No transaction may be left open once the insert and update have returned.
        Assert.False(typConnection.dbcConnector.IsInTransaction())
        ' An empty history means neither call raised any message through the handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnEquipmentPropertyValueIsAddedAndChangedOnItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLine As New cls_FML_EquipPropertyLine With {.EquipPropertyID = 6, .MasterPropertyID = 2, .LineNo = 1, .ValueText = "Stainless", .ValueNumber = 316}

        Assert.True(clsEquipPropertyLine.InsertFML_EquipPropertyLine(typLine, typConnection))
        Dim typRead As cls_FML_EquipPropertyLine = clsEquipPropertyLine.GetFML_EquipPropertyLine(" WHERE [EquipPropertyID] = 6", typConnection)
        typRead.ValueText = "Mild steel"
        typRead.ValueNumber = 250
        Assert.True(clsEquipPropertyLine.UpdateFML_EquipPropertyLine(typRead, typConnection))

        ' This time the row is read back through the overload that takes an ID rather than a WHERE
        ' clause.
        typRead = clsEquipPropertyLine.GetFML_EquipPropertyLine(typRead.ID, typConnection)
        ' The ID fields must come back as they were inserted, alongside the two changed values.
        Assert.Equal("6 2 1 Mild steel 250", typRead.EquipPropertyID & " " & typRead.MasterPropertyID & " " & typRead.LineNo & " " & typRead.ValueText & " " & typRead.ValueNumber)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnExchangeRateIsReadBackByItsCurrencyAndByID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The rate is saved without an ID, so the test can find it only by its currency.
        Assert.True(clsExchangeRate.SaveExchangeRate(New cls_FMS_ExchangeRate With {.CurrencyID = 7, .ExchangeRate = 0.651234, .EffectiveDateTime = #3/1/2026#}, typConnection))

        Dim typRead As cls_FMS_ExchangeRate = clsExchangeRate.GetFMS_ExchangeRate(" WHERE [CurrencyID] = 7", typConnection)
        ' Both values are rounded to 6 decimal places before comparing, so storage rounding beyond
        ' the sixth digit does not fail the test.
        Assert.Equal(0.651234, CDbl(typRead.ExchangeRate), 6)
        Assert.Equal(#3/1/2026#, typRead.EffectiveDateTime)
        ' Reading by the ID that the first read returned must reach the same row, currency 7.
        Assert.Equal(7L, clsExchangeRate.GetFMS_ExchangeRate(typRead.ID, typConnection).CurrencyID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AForecastExchangeRateIsReadBackByItsCurrencyAndByID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Same shape as the exchange-rate test, but saved through the forecast class.
        Assert.True(clsForecastExchangeRate.SaveExchangeRate(New cls_FMS_ForecastExchangeRate With {.CurrencyID = 2, .ExchangeRate = 0.68, .EffectiveDateTime = #4/1/2026#}, typConnection))

        Dim typRead As cls_FMS_ForecastExchangeRate = clsForecastExchangeRate.GetFMS_ForecastExchangeRate(" WHERE [CurrencyID] = 2", typConnection)
        Assert.Equal(0.68, CDbl(typRead.ExchangeRate), 6)
        Assert.Equal(#4/1/2026#, typRead.EffectiveDateTime)
        ' Reading back by ID must again give currency 2.
        Assert.Equal(2L, clsForecastExchangeRate.GetFMS_ForecastExchangeRate(typRead.ID, typConnection).CurrencyID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CompanyInformationWrittenDirectlyIsInsertedThenUpdated()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The GST cash method, as CompanyTests seeds it (the class keeps the method for the whole process).
        Dim lCashID As Long = clsParamVar.GetID(typConnection, "GST_PAYMENT_METHOD", 1, ManageParameters.ReturnTypes.NumField1)
        Dim typInfo As New cls_CompanyInfo With {.Name = "Acme Logistics Pty Ltd", .TradingName = "Acme", .ABN = "12 345 678 901", .GSTTypeID = lCashID}

        ' Identity is taken straight after the insert, before any other statement runs, so the
        ' update that follows targets the new row.
        Assert.True(clsCompanyInfo.InsertCompanyInfo(typInfo, typConnection))
        typInfo.ID = typConnection.dbcConnector.Identity()
        typInfo.TradingName = "Acme Freight"
        Assert.True(clsCompanyInfo.UpdateCompanyInfo(typInfo, typConnection))

        ' GetCompanyInfo takes no filter; the row read back must show the new trading name and
        ' keep the ABN.
        Dim typRead As cls_CompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
        Assert.Equal("Acme Freight 12 345 678 901", typRead.TradingName & " " & typRead.ABN)
        ' The GSTTypeID saved above has to come back as the Cash member of the enum.
        Assert.Equal(eGSTPaymentMethod.Cash, clsCompanyInfo.GetCompanyGstPaymentMethod(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStoredStatementsNotesCountAsChangedOnlyWhenMoreThanSpacingAndStopsDiffer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Add is called with no values, so it binds an empty parameter set; the statement is
        ' stored with the note "Active branches.".
        Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title], [Notes]) VALUES ('frmBranchListing', 'SELECT [Code] FROM [Branch]', '[Code]', 'Branches', 'Active branches.')")
        Dim typStatement As cls_SQLStatements = clsGridInfo.GetSQLStatement("WHERE [Name] = 'frmBranchListing'", typConnection)

        ' The freshly read notes must not count as changed.
        Assert.False(typStatement.NotesChanged(typConnection))
        ' A doubled space with the full stop dropped must still compare as unchanged.
        typStatement.Notes = "Active  branches"
        Assert.False(typStatement.NotesChanged(typConnection))
        ' Adding a word is a real change.
        typStatement.Notes = "Active branches only"
        Assert.True(typStatement.NotesChanged(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARecordLockIsTakenUnderTheClientsSession()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The PurchaseOrder lock type is found through NumField1; the lock row's RefTypeID must
        ' equal this parameter's ID.
        Dim lTypeID As Long = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.PurchaseOrder, ManageParameters.ReturnTypes.NumField1)
        Try
            ' The client's session name, TERMINAL-7, is what the lock row has to record.
            Mod_GlobalVariables.SetWinsockClient(New Winsock.Winsock With {.SessionName = "TERMINAL-7"}, typConnection)

            Assert.True(clsRecordLock.LockRecord(eRecordLockType.PurchaseOrder, 42, typConnection))
        Finally
            ' The client is cleared even if locking fails, so later tests do not start under this
            ' session.
            Mod_GlobalVariables.SetWinsockClient(Nothing, typConnection)
        End Try

        ' Single() fails on zero rows or on more than one, so exactly one lock row must exist.
        Dim rowLock As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [RefTypeID], [ReferenceID], [SessionName] FROM [RecordLock]").Rows.Cast(Of DataRow).Single()
        Assert.Equal(lTypeID & " 42 TERMINAL-7", rowLock("RefTypeID") & " " & rowLock("ReferenceID") & " " & rowLock("SessionName"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheSavedMessageNamesTheKindOfDocumentByItsLockType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The lock type decides the document wording in the message, here "Purchase order".
        clsCommonFunctions.ShowSavedMessage(eRecordLockType.PurchaseOrder, "PO0001", typConnection)

        ' The information box is the history's only message.
        Assert.Matches("^\S+ \S+ stdDocumentSaved: Purchase order, PO0001$", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACycleCountCategoryUpdateStoppedAtItsProductCountChangesNothing()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The warehouse and the principal are both flagged for cycle counting, and exactly one
        ' active product-warehouse row is added. That makes the expected count of products 1.
        Dim lWarehouseID As Long = Add(typConnection, "INSERT INTO [WMS_Warehouse] ([Code], [Description], [UseCycleCounting]) VALUES ('WH8', 'Cycled warehouse', 1)")
        Dim lPrincipalID As Long = Add(typConnection, "INSERT INTO [WMS_Principal] ([UseCycleCounting]) VALUES (1)")
        ' A MinDespatches of 0 gives this category no despatch threshold for the product to miss.
        Dim typSlow As New cls_WMS_CycleCountCategory With {.Code = "C", .Description = "Slow movers", .PrincipalID = lPrincipalID, .MinDespatches = 0}
        Assert.True(clsCycleCountCategory.InsertWMS_CycleCountCategory(typSlow, typConnection))
        Dim lProductID As Long = Add(typConnection, "INSERT INTO [Product] ([Code], [LongDescription], [PrincipalID]) VALUES ('SLOW', 'SLOW', @p0)", lPrincipalID)
        Dim lProdWHID As Long = Add(typConnection, "INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [PrincipalID], [Active]) VALUES (@p0, @p1, @p2, 1)", lProductID, lWarehouseID, lPrincipalID)
        Dim objUpdate As New clsCycleCountCategoryUpdate
        Dim iToProcess As Integer, bFinished As Boolean
        ' The progress screen's Cancel, pressed as the count of products comes in.
        AddHandler objUpdate.NumberOfProductsToProcess, Sub(sender, e)
                                                            iToProcess = e.NumRecords
                                                            objUpdate.Abort()
                                                        End Sub
        ' Even after an abort, FinishedProcessing must still be raised.
        AddHandler objUpdate.FinishedProcessing, Sub(sender, e) bFinished = True

        ' The method runs synchronously, so the flags set by the handlers can be checked as soon
        ' as it returns.
        objUpdate.UpdateWarehouseCategories(lWarehouseID, typConnection)

        Assert.Equal(1, iToProcess)
        Assert.True(bFinished)
        ' ISNULL turns a NULL category into 0, so CLng succeeds whether the column was left NULL
        ' or set to 0. Either way, no category was written.
        Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataTable("SELECT ISNULL([CycleCountCategoryID], 0) FROM [WMS_ProdWH] WHERE [ID] = " & lProdWHID).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACycleCountGenerationStoppedAtItsFirstStatusMakesNoCount()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWarehouseID As Long = Add(typConnection, "INSERT INTO [WMS_Warehouse] ([Code], [Description], [UseCycleCounting]) VALUES ('WH7', 'Cycled warehouse', 1)")
        ' The principal is given a cycle count length of 6, and the category below a MinCounts of
        ' 12.
        Dim lPrincipalID As Long = Add(typConnection, "INSERT INTO [WMS_Principal] ([CycleCountLength], [UseCycleCounting]) VALUES (6, 1)")
        Dim typCategory As New cls_WMS_CycleCountCategory With {.Code = "A", .Description = "Fast movers", .MinCounts = 12, .PrincipalID = lPrincipalID}
        Assert.True(clsCycleCountCategory.InsertWMS_CycleCountCategory(typCategory, typConnection))
        Dim lProductID As Long = Add(typConnection, "INSERT INTO [Product] ([Code], [LongDescription], [PrincipalID], [CycleCountCategoryID]) VALUES ('BOLT', 'Bolt', @p0, @p1)", lPrincipalID, typCategory.ID)
        ' Stock on hand of 10 gives the product quantity at this warehouse.
        Add(typConnection, "INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [PrincipalID], [SOHQty]) VALUES (@p0, @p1, @p2, 10)", lProductID, lWarehouseID, lPrincipalID)
        ' All seven day flags are set, so the test does not depend on which weekday Today is.
        Add(typConnection, "INSERT INTO [WMS_CycleCountDays] ([WarehouseID], [PrincipalID], [MondayFlag], [TuesdayFlag], [WednesdayFlag], [ThursdayFlag], [FridayFlag], [SaturdayFlag], [SundayFlag]) VALUES (@p0, @p1, 1, 1, 1, 1, 1, 1, 1)", lWarehouseID, lPrincipalID)
        Dim objGeneration As New clsCycleCountGeneration
        ' The value starts at -1, so reading 0 afterwards shows that GenerationComplete was raised
        ' and reported no counts.
        Dim iGenerated As Integer = -1
        ' Cancel pressed once the products to count are loaded.
        AddHandler objGeneration.StatusChanged, Sub(sender, e) objGeneration.Abort()
        AddHandler objGeneration.GenerationComplete, Sub(sender, e) iGenerated = e.NumberCountsGenerated

        ' The run date is Today, and generation is limited to the seeded warehouse and principal.
        objGeneration.GenerateCycleCounts(typConnection, lWarehouseID, Today, 0, lPrincipalID)

        Assert.Equal(0, iGenerated)
        ' No count header may be written after the abort.
        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [WMS_CycleCountHeader]").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADangerousGoodsPairIsAddedOnItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' Only the pair itself is stored: class 3 with class 8.
        Assert.True(clsDGMatrix.InsertTMS_DGMatrix(New cls_TMS_DGMatrix With {.DGClassID1 = 3, .DGClassID2 = 8}, typConnection))

        Assert.Equal(8L, clsDGMatrix.GetTMS_DGMatrix(" WHERE [DGClassID1] = 3", typConnection).DGClassID2)
        ' A list that holds both classes of the stored pair fails validation. The empty string
        ' list is passed in as the method requires, and the history check below shows the failure
        ' raised no message.
        Assert.False(clsDGMatrix.ValidateDGCombinations(New List(Of Long) From {3, 8}, New List(Of String), typConnection))
        ' The insert must not leave a transaction open.
        Assert.False(typConnection.dbcConnector.IsInTransaction())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APartysTelephoneGridIsListedAndASecondDefaultNumberRefused()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Telephone types are looked up through FlagField1, unlike the NumField1 lookups in the
        ' other tests.
        Dim lPhoneID As Long = clsParamVar.GetID(typConnection, "TELEPHONE_TYPE", TelephoneType.Telephone, ManageParameters.ReturnTypes.FlagField1)
        Dim lFaxID As Long = clsParamVar.GetID(typConnection, "TELEPHONE_TYPE", TelephoneType.Fax, ManageParameters.ReturnTypes.FlagField1)
        ' Creditor 5 gets two telephones, one of them the default, and one default fax. That is
        ' one default per type.
        For Each typPhone In {New cls_Telephone With {.TelephoneTypeID = lPhoneID, .ReferenceID = 5, .ReferenceType = ReferenceType.CREDITOR, .TelephoneNo = "02 9000 0001", .IsDefault = 1},
                              New cls_Telephone With {.TelephoneTypeID = lPhoneID, .ReferenceID = 5, .ReferenceType = ReferenceType.CREDITOR, .TelephoneNo = "02 9000 0002"},
                              New cls_Telephone With {.TelephoneTypeID = lFaxID, .ReferenceID = 5, .ReferenceType = ReferenceType.CREDITOR, .TelephoneNo = "02 9000 0009", .IsDefault = 1}}
            ' GetSQL_SaveTelephone only builds the SQL text; the connector runs it.
            Assert.True(typConnection.dbcConnector.ExecSQL(clsTelephone.GetSQL_SaveTelephone(typPhone, typConnection)))
        Next
        Dim objPhones As New clsTelephone
        ' The grid sits on a shown form, so it has a binding context when SetTableStyle and
        ' SetGrid bind it.
        Using frmCreditor As New Form
            Dim grdPhones As New ICSGrid.StdGrid
            frmCreditor.Controls.Add(grdPhones)
            frmCreditor.Show()
            objPhones.SetTableStyle(grdPhones, typConnection)
            ' SetGrid loads the numbers of creditor 5 into the grid's data source.
            clsTelephone.SetGrid(grdPhones, ReferenceType.CREDITOR, 5, typConnection)
            ' The array starts as Nothing and is read after the call, so Populate_Telephone fills
            ' it through the argument.
            Dim typPhones() As cls_Telephone = Nothing

            ' One default telephone and one default fax pass.
            Assert.True(objPhones.Populate_Telephone(grdPhones, typPhones, typConnection))
            ' Rows come back in insertion order; the type code is 0 for the two telephones and 1
            ' for the fax.
            Assert.Equal({"0 02 9000 0001", "0 02 9000 0002", "1 02 9000 0009"}, typPhones.Select(Function(t) t._TelephoneTypeCode & " " & t.TelephoneNo).ToArray())
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

            ' The user ticks the second telephone as the default too.
            CType(grdPhones.DataSource, DataSet).Tables(0).Rows(1)("IsDefault") = 1
            Assert.False(objPhones.Populate_Telephone(grdPhones, typPhones, typConnection))
        End Using
        ' Refusing the second default leaves Telephone_1 as the history's only message.
        Assert.Matches("^\S+ \S+ Telephone_1$", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReceiversOpeningHoursGridPassesAndAMissingClosingTimeIsRefused()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A DAYOFWEEK parameter for Monday is added, with 2 as its number.
        Dim lMondayID As Long = TestDatabase.AddParam(typConnection, "DAYOFWEEK", "MON", 2)
        Assert.True(clsOpenTimes.InsertOpenTimes(New cls_OpenTimes With {.Type = ReferenceType.SENDERRECEIVER, .SenderReceiverID = 15, .StartDayID = lMondayID, .EndDayID = lMondayID,
                                                                         .StartTime = #8:00:00 AM#, .EndTime = #5:00:00 PM#, .Description = "Weekday"}, typConnection))
        Using frmReceiver As New Form
            Dim grdHours As New ICSGrid.StdGrid
            frmReceiver.Controls.Add(grdHours)
            frmReceiver.Show()
            clsOpenTimes.SetTableStyle(grdHours, typConnection)
            ' The grid is filled for sender/receiver 15 only.
            clsOpenTimes.SetGrid(grdHours, ReferenceType.SENDERRECEIVER, 15, typConnection)
            Dim dtsHours As DataSet = CType(grdHours.DataSource, DataSet)

            Assert.Equal(1, dtsHours.Tables(0).Rows.Count)
            ' One complete row passes validation without any message.
            Assert.True(clsOpenTimes.ValidateGrid(dtsHours, typConnection))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

            ' The closing time is cleared.
            dtsHours.Tables(0).Rows(0)("EndTime") = DBNull.Value
            Assert.False(clsOpenTimes.ValidateGrid(dtsHours, typConnection))
        End Using
        ' clsOpenTimes_3 is the history's only message, raised for the missing closing time.
        Assert.Matches("^\S+ \S+ clsOpenTimes_3$", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PlannedBatchesSelectedInTheListingAreClearedFromTheSchedule()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWorkCentreID, lShiftID As Long
        ' The helper returns the card's ID and passes back the work centre and shift it created.
        Dim lCardID As Long = PlanningTests.SeedCardOnWorkCentre(typConnection, 500D, lWorkCentreID, lShiftID)
        ' @p3 fills both BatchDateTime and ShiftStartDate. The plan covers all 500 of the card's
        ' quantity over 5 hours.
        Dim lPlanID As Long = Add(typConnection, "INSERT INTO [FML_BatchCardPlan] ([BatchPlanHeaderID], [DependencyDepth], [BatchCardID], [WarehouseID], [TopMostMasterBatchID], [WorkCentreID], [ShiftID], [BatchDateTime], [ShiftStartDate], [DurationHours], [Quantity], [UOMID]) VALUES (0, 0, @p0, 3, 0, @p1, @p2, @p3, @p3, 5, 500, 0)",
            lCardID, lWorkCentreID, lShiftID, #1/4/2027 8:00:00 AM#)
        ' The listing view supplies the columns that AddSelectedRowsToBatchDetails reads from each
        ' selected row; FMWorkCentreID is a constant 0.
        Dim dtvListing As DataView = typConnection.dbcConnector.GetDataView("SELECT P.[ID] AS [BatchCardPlanID], P.[BatchCardID], P.[TopMostMasterBatchID], BC.[WarehouseID], BC.[FormulaID], BC.[ProductID], 0 AS [FMWorkCentreID], BC.[StatusID] FROM [FML_BatchCardPlan] AS P INNER JOIN [FML_BatchCard] AS BC ON BC.[ID] = P.[BatchCardID]")
        Using frmPlanning As New Form
            ' The handler is given the live planning form as its application object before any box
            ' is shown.
            typConnection.chlHandler.ApplicationObject = frmPlanning
            Dim grdListing As New ICSGrid.DBGrid With {.DataSource = dtvListing}
            frmPlanning.Controls.Add(grdListing)
            frmPlanning.Show()
            ' Row 0 is the listing's only row, the plan inserted above.
            grdListing.Select(0)
            Dim typMove As New clsPlanMoveScheduledItems.clsBatchesToMove(eBatchSchedulingContents.MoveExistingPlans, typConnection)

            Assert.True(typMove.AddSelectedRowsToBatchDetails(grdListing, typConnection))
            ' With one plan selected, the query text is just that plan's ID.
            Assert.Equal(lPlanID.ToString, typMove.GetBatchCardPlanQuery(True, False, typConnection))
            ' The planner confirms the clearing (the box's default answer).
            Assert.True(typMove.ClearSchedules(typConnection))
        End Using

        ' Every plan row must have been deleted.
        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FML_BatchCardPlan]").Rows.Count)
        ' The confirmation is the history's only message.
        Assert.Matches("^\S+ \S+ clsPlanMoveScheduledItems_18$", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AConsignmentsCreatedSmsIsQueuedOnceForItsPickupAndWithdrawnAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' SMS installed, read in as the calling program does when it starts; the process-wide list is cleared after.
        CodeListsFinanceOrdersServicesTests.InstallModule(typConnection, ICS_Enums.enumICSModules.SMS)
        ' The statement reads the sender's telephone number and is stored with the %DocumentID%
        ' token in its text.
        Dim lStatementID As Long = Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title]) VALUES ('smsCreatedSender', @p0, '', 0, 0, 0, 0, 0, '', 'Sender')",
                                       "SELECT [SenderTelephoneNo] AS [TelephoneNo] FROM [TMS_Consignment] WHERE [ID] = %DocumentID%")
        ' Values bind in order, so @p0 is the alert enum and @p1 is the statement ID as text; this
        ' links the alert type to the statement.
        Add(typConnection, "UPDATE [Param] SET [Value] = @p1 WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @p0", EnumEmailAndExportType.Consignment_Created_Alert, lStatementID.ToString)
        ' The template must point at this mailing-type parameter so that the alert can find its
        ' message.
        Dim lTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.Consignment_Created_Alert, ManageParameters.ReturnTypes.NumField1)
        ' A mobile number format row is added for code AU.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('MOBILE_FORMATS', 'AU', '04', '614')")
        Assert.True(clsSMSTemplate.InsertSMSTemplate(New cls_SMSTemplate With {.TemplateName = "Created", .TemplateForID = lTypeID, .Message = "Your pickup is booked"}, typConnection))
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [SenderTelephoneNo]) VALUES ('CN000001', '0400 000 001')")
        Try
            ' The third argument makes the check read the installed modules; this check must
            ' succeed before any SMS call.
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.SMS, typConnection, True))

            ' Saved twice with a manual pickup: one alert waits for the sender.
            Assert.True(clsSendSMS.CreateConsignmentCreatedSMSLog(typConnection, lConsignmentID, clsSendSMS.e_SMSOption.PickupSMS, False))
            ' The second identical call must not queue another alert.
            Assert.True(clsSendSMS.CreateConsignmentCreatedSMSLog(typConnection, lConsignmentID, clsSendSMS.e_SMSOption.PickupSMS, False))
            ' After two calls, only one log row is expected for the consignment with DocumentID_2
            ' set to 1.
            Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [SMSLog] WHERE [DocumentID] = " & lConsignmentID & " AND [DocumentID_2] = 1").Rows.Count)
            ' Then switched to an automatic pickup: the waiting alert goes.
            Assert.True(clsSendSMS.RemoveConsignmentCreatedSMSLog(typConnection, lConsignmentID, clsSendSMS.e_SMSOption.PickupSMS, False))
            ' Removing the alert empties the SMS log entirely.
            Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [SMSLog]").Rows.Count)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' The private shared cache of installed modules is set to Nothing, so later tests read
            ' the modules afresh.
            GetType(clsModulesInstalled).GetField("_hstModulesInstalled", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub AProgramInATransferFolderIsRunToItsEnd()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A GUID in "N" format, 32 hex digits without hyphens, gives each run its own folder.
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sFolder)
        Try
            Dim sProgram As String = IO.Path.Combine(sFolder, "export.sh")
            ' The script writes "done" into ran.txt. Lines end in vbLf for the shell, and the
            ' output path is quoted so spaces in the temp path do not split it.
            IO.File.WriteAllText(sProgram, "#!/bin/sh" & vbLf & "echo done > """ & IO.Path.Combine(sFolder, "ran.txt") & """" & vbLf)
            ' The script needs the execute bit before it can be run directly. Waiting for chmod to
            ' exit makes sure the bit is set before ExecuteFile starts.
            Diagnostics.Process.Start("chmod", "+x """ & sProgram & """").WaitForExit()

            ' The action names a folder and a file in it; ExecuteFile runs that file.
            Assert.True(clsDTFile.ExecuteFile(typConnection, New cls_DT_Action With {.TargetDirectory = sFolder, .TargetFile = "export.sh"}))

            ' Trim drops the newline that echo adds, so the comparison is with "done" alone.
            Assert.Equal("done", IO.File.ReadAllText(IO.Path.Combine(sFolder, "ran.txt")).Trim())
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' The folder is deleted with its contents even when an assertion fails.
            IO.Directory.Delete(sFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub AListingsSubtotalRowsArePaintedInTheirSystemColour()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The subtotal colour is stored as text, "#FF0000", which the check below expects to be
        ' drawn as Color.Red.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Value]) VALUES ('ICS_SYSTEM_COLOUR', 'SUBTOTAL_ROWS', 'Subtotal rows', '#FF0000')")
        Dim dtbListing As New DataTable("Listing")
        dtbListing.Columns.Add("Debtor", GetType(String))
        dtbListing.Columns.Add("ColourCode", GetType(Integer))
        dtbListing.Rows.Add("ACME", 0)
        ' The ColourCode column marks the row's kind; row 1 is a subtotal row and row 0 a plain
        ' one.
        dtbListing.Rows.Add("ACME total", CInt(clsAddSubtotalsToDataView.enumRowName.SubTotalRows))
        Using frmListing As New Form With {.Width = 300, .Height = 200}
            Dim grdListing As New ICSGrid.DBGrid With {.Dock = DockStyle.Fill}
            ' The style's MappingName matches the DataTable's name, so the style applies to the
            ' DataView built on that table.
            Dim tsListing As New DataGridTableStyle With {.MappingName = "Listing"}
            tsListing.GridColumnStyles.Add(New ICSGrid.DataGridTextColumn With {.MappingName = "Debtor", .HeaderText = "Debtor", .Width = 150})
            grdListing.TableStyles.Add(tsListing)
            grdListing.DataSource = New DataView(dtbListing)
            frmListing.Controls.Add(grdListing)
            frmListing.Show()

            ' The grid is coloured for rows of the SubTotalRows kind, using the SUBTOTAL_ROWS
            ' colour.
            clsAddSubtotalsToDataView.ColourSubTotalRows(grdListing, "SUBTOTAL_ROWS", clsAddSubtotalsToDataView.enumRowName.SubTotalRows, typConnection)

            Using bmpGrid As New Drawing.Bitmap(grdListing.Width, grdListing.Height)
                ' The grid is drawn offscreen into a bitmap, so cell colours can be read back as
                ' pixels.
                grdListing.DrawToBitmap(bmpGrid, New Drawing.Rectangle(0, 0, grdListing.Width, grdListing.Height))
                Dim fnBack = Function(iRow As Integer) As Integer
                                 Dim rctCell As Drawing.Rectangle = grdListing.GetCellBounds(iRow, 0)
                                 ' The pixel is taken 3 pixels inside the cell's right edge, at
                                 ' mid-height, away from the text in the 150-pixel column. For a
                                 ' cell at Top 20 with Height 16, that is y = 28.
                                 Return bmpGrid.GetPixel(rctCell.Right - 3, rctCell.Top + rctCell.Height \ 2).ToArgb()
                             End Function
                Assert.Equal(Drawing.Color.Red.ToArgb(), fnBack(1))
                ' The plain row must keep a background that is not red.
                Assert.NotEqual(Drawing.Color.Red.ToArgb(), fnBack(0))
            End Using
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APutAwayLineIsAddedAndItsPickedQuantityChangedOnItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lBoltID As Long = Add(typConnection, "INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('BOLT', 'Bolt')")

        ' The line is inserted with a stock quantity of 36 and no picked quantity set.
        Assert.True(clsPutAwayLine.InsertWMS_PutAwayLine(New cls_WMS_PutAwayLine With {.PutAwayID = 9, .ProductID = lBoltID, .StockQty = 36}, typConnection))
        ' Put-away 9 has one line; its rows are turned into the line object.
        Dim typLine As cls_WMS_PutAwayLine = clsPutAwayLine.Populate_WMS_PutAwayLine(clsPutAwayLine.GetPutAwayLines(9, typConnection), typConnection)
        typLine.PickedQty = 24
        ' Only the picked quantity has been changed before the update.
        Assert.True(clsPutAwayLine.UpdateWMS_PutAwayLine(typLine, typConnection))

        typLine = clsPutAwayLine.Populate_WMS_PutAwayLine(clsPutAwayLine.GetPutAwayLines(9, typConnection), typConnection)
        ' The product and the stock quantity must be unchanged, with the picked quantity now 24.
        Assert.Equal(lBoltID & " 36 24", typLine.ProductID & " " & typLine.StockQty & " " & typLine.PickedQty)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
