''' <summary>
''' The shared classes (issue 18, other.tsv), round 5: branches, child companies, stored statements and their
''' release script, the dangerous goods matrix, extra costs and the trigger queue, each run from its public calls
''' on the stand-in.
''' </summary>
Public Class SharedClassLaterJobsTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub ABranchIsSavedWithItsAddressAndContactsFoundByCodeAndRenamed()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typBranch As New cls_Branch With {.Code = "BNE", .Name = "Brisbane", .ContactPerson = "Sam", .Active = 1}
        typBranch.Address = New cls_Address With {.Address = "2 Quay Street", .Suburb = "Brisbane City", .Postcode = "4000"}
        typBranch.Telephone = {New cls_Telephone With {.TelephoneNo = "07 3000 0000", .IsDefault = 1}}
        typBranch.Email = {New cls_Email With {.EmailAddress = "bne@example.com", .IsDefault = 1}}

        Assert.True(clsBranch.InsertBranch(typBranch, typConnection))
        Assert.True(clsBranch.IsExist_Branch("BNE", typConnection))
        Dim typRead As cls_Branch = clsBranch.GetBranch(" WHERE [Code] = 'BNE'", typConnection)
        Assert.False(clsBranch.IsExist_Branch("BNE", typConnection, typRead.ID))
        Assert.Equal("Sam", typRead.ContactPerson)
        Assert.Equal("Brisbane City", typRead.Address.Suburb)
        Assert.Equal("07 3000 0000", clsTelephone.GetTelephone(typConnection, ReferenceType.BRANCH, typRead.ID).Tables(0).Rows(0)("TelephoneNo"))
        Assert.Equal("bne@example.com", clsEmail.GetEmails(ReferenceType.BRANCH, typRead.ID, typConnection).Single().EmailAddress)

        ' The branch screen hands its phone and e-mail grids back with the record.
        typRead.Name = "Brisbane North"
        typRead.Telephone = {}
        typRead.Email = {}
        Assert.True(clsBranch.UpdateBranch(typRead, typConnection, ICS_Enums.enumFormOpeningMode.FormMode_EDIT))
        Assert.Equal("Brisbane North", clsBranch.GetBranch(typRead.ID, typConnection).Name)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AChildCompanyIsMovedToAnotherDatabaseAndLocationAndThenRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFirstID As Long = Add(typConnection, "INSERT INTO [FMS_GL_Location] ([Code], [Description]) VALUES ('BNE', 'Brisbane')")
        Dim lSecondID As Long = Add(typConnection, "INSERT INTO [FMS_GL_Location] ([Code], [Description]) VALUES ('SYD', 'Sydney')")
        Dim sFirstDatabase As String = TestDatabase.CreateDatabase()
        Dim sSecondDatabase As String = TestDatabase.CreateDatabase()
        Dim sPassword As String = "secret"
        Dim objCrypto As New CommonLibrary.Encryption("CommonLibrary.Encryption")
        objCrypto.Encrypt(sPassword)
        Dim typChild As New cls_CompanyChild With {.CompanyCode = "BNE", .IPAddress = "localhost", .DatabaseName = sFirstDatabase, .UserName = "sa",
                                                  .Password = sPassword, .GLLocationID = lFirstID, .EmailAddress = "bne@acme.test"}
        Assert.True(clsCompanyChild.InsertCompanyChild(typChild, typConnection))
        Assert.True(clsCompanyChild.IsExist_CompanyChild("BNE", 0, typConnection))
        Assert.False(clsCompanyChild.IsExist_CompanyChild("BNE", typChild.ID, typConnection))
        Assert.True(clsCompanyChild.IsExist_CompanyChildDatabase("localhost", 0, sFirstDatabase, 0, typConnection))
        Assert.True(clsCompanyChild.IsLocationUsed(lFirstID, 0, typConnection))
        Assert.Equal(typChild.ID, clsCompanyChild.GetCompanyChildIDFromCode("BNE", typConnection.dbcConnector, typConnection))
        Assert.Equal(-1L, clsCompanyChild.GetCompanyChildIDFromCode("SYD", typConnection.dbcConnector, typConnection))

        ' The child company moves to another database and another location.
        Dim typMoved As cls_CompanyChild = clsCompanyChild.GetCompanyChild(typChild.ID, typConnection)
        typMoved.DatabaseName = sSecondDatabase
        typMoved.GLLocationID = lSecondID
        Assert.True(clsCompanyChild.UpdateCompanyChild(typMoved, typConnection))
        Dim typFirstConnection As clsConnectionVars = TestDatabase.Connect(sFirstDatabase)
        Dim typSecondConnection As clsConnectionVars = TestDatabase.Connect(sSecondDatabase)
        Assert.Equal(0L, clsCompanyParent.GetCompanyParent(typFirstConnection).ID)
        Assert.Equal("BNE", clsCompanyParent.GetCompanyParent(typSecondConnection).CompanyCode)
        Dim sFlags As String = "SELECT [IsChildLocation] FROM [FMS_GL_Location] ORDER BY [ID]"
        Assert.Equal({0, 1}, typConnection.dbcConnector.GetDataTable(sFlags).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray())
        Assert.False(clsCompanyChild.IsLocationUsed(lFirstID, 0, typConnection))
        Assert.Equal(sSecondDatabase, clsCompanyChild.GetCompanyChildren(CType(typConnection.dbcConnector, DBConnector.SQLServer), typConnection).Single().DatabaseName)

        ' Removed: its database forgets the parent and the location is free again.
        Assert.True(clsCompanyChild.DeleteCompanyChild(typChild.ID, typConnection))
        Assert.Equal(0L, clsCompanyParent.GetCompanyParent(typSecondConnection).ID)
        Assert.Equal({0, 0}, typConnection.dbcConnector.GetDataTable(sFlags).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray())
        Assert.False(clsCompanyChild.HasChildren(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory() & typFirstConnection.chlHandler.GetMessageHistory() & typSecondConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStoredStatementRunsWithItsConditionsAndItsReleaseScriptRebuildsItElsewhere()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title], [Notes]) VALUES ('frmBranchListing', @p0, '[Code]', 'Branches', 'Active branches')",
            "SELECT [Code], [Name] FROM [Branch] WHERE [Active] = %Active%")
        Assert.True(clsGridInfo.SaveGridInfo({New cls_GridInfo With {.Name = "frmBranchListing", .DBFieldName = "Code", .HeaderText = "Code", .ColWidth = 80, .Position = 1},
                                             New cls_GridInfo With {.Name = "frmBranchListing", .DBFieldName = "Name", .HeaderText = "Branch", .ColWidth = 200, .Position = 2}}, typConnection))
        For Each sCode In {"SYD", "BNE", "OLD"}
            Add(typConnection, "INSERT INTO [Branch] ([Code], [Name], [Active]) VALUES (@p0, @p0, @p1)", sCode, If(sCode = "OLD", 0, 1))
        Next

        Assert.True(clsGridInfo.CheckExists_SQL_Statements("frmBranchListing", typConnection))
        Assert.False(clsGridInfo.CheckExists_SQL_Statements("frmNoListing", typConnection))
        Assert.Equal("Branches", clsGridInfo.GetSQLStatements("WHERE [Name] LIKE 'frmBranch%'", typConnection).Single().Title)
        Dim dtsResult As DataSet = clsGridInfo.GetGridConfigResult("frmBranchListing", New Dictionary(Of String, String) From {{"%Active%", "1"}}, "", typConnection)
        Assert.Equal({"BNE", "SYD"}, dtsResult.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Code").ToString).ToArray())

        ' The release script, run on another database, puts the statement and its columns there.
        Dim sScript As String = Path.GetTempFileName()
        Try
            clsGridInfo.CreateGrid_ReleaseScript("frmBranchListing", sScript, typConnection)
            Dim typOther As clsConnectionVars = TestDatabase.Connect()
            For Each sBatch In File.ReadAllText(sScript).Split({"GO--RUNTOLINE"}, StringSplitOptions.RemoveEmptyEntries).Where(Function(s) s.Trim <> "")
                Assert.True(typOther.dbcConnector.ExecSQL(sBatch), typOther.dbcConnector.GetErrorException()?.Message)
            Next
            Dim typStatement As cls_SQLStatements = clsGridInfo.GetSQLStatement("WHERE [Name] = 'frmBranchListing'", typOther)
            Assert.Equal("[Code]", typStatement.Order_By)
            Assert.Equal("Active branches", typStatement.Notes)
            Assert.Equal({"Code:80", "Branch:200"}, clsGridInfo.GetGridInfoLines("frmBranchListing", typOther).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("HeaderText") & ":" & r("ColWidth")).ToArray())
            Assert.Equal("", typOther.chlHandler.GetMessageHistory())
        Finally
            File.Delete(sScript)
        End Try
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DangerousGoodsThatMustNotTravelTogetherAreKeptAndCheckedAgainstALoad()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lstMatrix As New List(Of cls_TMS_DGMatrix) From {
            New cls_TMS_DGMatrix With {.DGClassID1 = 3, .DGClassID2 = 8},
            New cls_TMS_DGMatrix With {.DGClassID1 = 2, .DGClassID2 = 5},
            New cls_TMS_DGMatrix With {.DGUNIDNumber1 = "1203", .DGUNIDNumber2 = "1789"}}
        Assert.True(clsDGMatrix.SaveDGMatrixEntries(lstMatrix, typConnection))

        ' The class 2/5 entry is dropped and the 3/8 entry becomes 3/6.
        Dim typFirst As cls_TMS_DGMatrix = clsDGMatrix.GetTMS_DGMatrix(" WHERE [DGClassID1] = 3", typConnection)
        Dim typSecond As cls_TMS_DGMatrix = clsDGMatrix.GetTMS_DGMatrix(" WHERE [DGClassID1] = 2", typConnection)
        typSecond._IsDeleted = True
        Assert.True(clsDGMatrix.SaveDGMatrixEntries(New List(Of cls_TMS_DGMatrix) From {typSecond}, typConnection))
        typFirst.DGClassID2 = 6
        Assert.True(clsDGMatrix.UpdateTMS_DGMatrix(typFirst, typConnection))
        Assert.Equal(6L, clsDGMatrix.GetTMS_DGMatrix(typFirst.ID, typConnection).DGClassID2)
        Assert.Equal(0L, clsDGMatrix.GetTMS_DGMatrix(typSecond.ID, typConnection).ID)

        Assert.False(clsDGMatrix.ValidateDGCombinations(New List(Of Long) From {3, 6, 9}, New List(Of String) From {"1090"}, typConnection))
        Assert.True(clsDGMatrix.ValidateDGCombinations(New List(Of Long) From {2, 5, 8}, New List(Of String) From {"1203"}, typConnection))
        Assert.False(clsDGMatrix.ValidateDGCombinations(New List(Of Long) From {9}, New List(Of String) From {"1789", "1203"}, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnExtraCostIsFoundByItsPricingCodeAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPricingID As Long = TestDatabase.AddParam(typConnection, "PRICING_CODE", "TOLL", 0)
        Assert.True(clsExtraCost.InsertTMS_ExtraCost(New cls_TMS_ExtraCost With {.Code = "TOLL", .Description = "Road toll", .GLAccountID = 61, .PricingCodeID = lPricingID}, typConnection))
        Dim lTollID As Long = clsExtraCost.GetTMS_ExtraCostIDFromPricingCode("TOLL", typConnection)
        Assert.NotEqual(0L, lTollID)
        Assert.Equal(0L, clsExtraCost.GetTMS_ExtraCostIDFromPricingCode("WAIT", typConnection))
        Assert.Equal(lTollID, clsExtraCost.GetTMS_ExtraCostPricingCodeID(lPricingID, typConnection).ID)
        Assert.True(clsExtraCost.IsExist_TMS_ExtraCost("TOLL", typConnection))
        Assert.False(clsExtraCost.IsExist_TMS_ExtraCost("TOLL", typConnection, lTollID))

        Dim typToll As cls_TMS_ExtraCost = clsExtraCost.GetTMS_ExtraCost(lTollID, typConnection)
        typToll.Description = "Motorway toll"
        typToll.ApplyFuelLevy = DBConnector.YesNoType.Yes
        Assert.True(clsExtraCost.UpdateTMS_ExtraCost(typToll, typConnection))
        Dim typRead As cls_TMS_ExtraCost = clsExtraCost.GetTMS_ExtraCost(lTollID, typConnection)
        Assert.Equal("Motorway toll", typRead.Description)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.ApplyFuelLevy)
        Assert.Equal(61L, typRead.GLAccountID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AQueuedChangeIsCorrectedAndListed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        For Each lLine In {31L, 32L}
            Assert.True(clsTriggerQueue.InsertTriggerQueue(New cls_TriggerQueue With {.ReferenceTypeEnum = e_TriggerReferenceType.ManifestLine, .ReferenceID = lLine, .FieldName = "TrackingStatusID",
                                                                                   .OldValue = "2", .NewValue = "5", .LogDateTime = #2026-05-04 10:30:00#, .UserID = 3}, typConnection))
        Next
        Dim typQueued As cls_TriggerQueue = clsTriggerQueue.GetTriggerQueue(" WHERE [ReferenceID] = 32", typConnection)
        typQueued.NewValue = "6"
        Assert.True(clsTriggerQueue.UpdateTriggerQueue(typQueued, typConnection))

        Assert.Equal("6", clsTriggerQueue.GetTriggerQueue(typQueued.ID, typConnection).NewValue)
        Dim lstQueue As List(Of cls_TriggerQueue) = clsTriggerQueue.GetTriggerQueueList(" WHERE [FieldName] = 'TrackingStatusID' ORDER BY [ReferenceID]", "", typConnection)
        Assert.Equal({"31:5", "32:6"}, lstQueue.Select(Function(q) q.ReferenceID & ":" & q.NewValue).ToArray())
        Assert.Equal(#2026-05-04 10:30:00#, lstQueue(1).LogDateTime)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub EquipmentIsChangedWithItsPropertyValuesAndItsLastTestIsDescribed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPropertySetID As Long = TestDatabase.AddParam(typConnection, "QA_PROPERTY_SET", "MIXER", 0)
        Dim typMixer As New cls_FML_Equipment With {.Code = "MX1", .Description = "Mixer", .Model = "M-400", .GeneralPropSetID = lPropertySetID}
        typMixer._Properties.Lines.Add(New cls_FML_EquipPropertyLine With {.MasterPropertyID = 5, .LineNo = 1, .ValueText = "400 L", .ValueNumber = 400})
        Assert.True(clsEquipment.InsertEquipment(typMixer, typConnection))
        Assert.Equal("(no previous tests)", clsEquipment.GetLastTestDescription(0, 0, typMixer.ID, typConnection))

        ' The equipment screen reads the record with its property set, changes a value and adds one.
        Dim typRead As cls_FML_Equipment = clsEquipment.GetFML_Equipment(typMixer.ID, typConnection)
        typRead._Properties = clsEquipProperty.GetFML_EquipProperty(" WHERE [EquipmentID] = " & typMixer.ID, typConnection)
        typRead._Properties.Lines.Add(New cls_FML_EquipPropertyLine With {.MasterPropertyID = 5, .LineNo = 1, .ValueText = "450 L", .ValueNumber = 450})
        typRead._Properties.Lines.Add(New cls_FML_EquipPropertyLine With {.MasterPropertyID = 6, .LineNo = 2, .ValueText = "3 phase"})
        typRead.Model = "M-450"
        Assert.True(clsEquipment.UpdateEquipment(typRead, typConnection))

        Assert.Equal("M-450", clsEquipment.GetFML_Equipment(typMixer.ID, typConnection).Model)
        Dim dtbSets As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FML_EquipProperty] WHERE [EquipmentID] = @p0", New Hashtable From {{"@p0", typMixer.ID}})
        Assert.Equal(1, dtbSets.Rows.Count)
        Dim dtbLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ValueText] FROM [FML_EquipPropertyLine] WHERE [EquipPropertyID] = @p0 ORDER BY [LineNo]", New Hashtable From {{"@p0", dtbSets.Rows(0)(0)}})
        Assert.Equal({"450 L", "3 phase"}, dtbLines.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray())

        ' A test answered three days ago.
        Add(typConnection, "INSERT INTO [FML_QAAnswer] ([EquipmentID], [ReferenceType], [AnswerDate]) VALUES (@p0, 20, @p1)", typMixer.ID, Now.AddDays(-3).AddHours(-1))
        Assert.EndsWith("(> 3 days ago)", clsEquipment.GetLastTestDescription(0, 0, typMixer.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADeliveryCycleIsChangedAndItsScheduleListedFromToday()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim fnAllDays = Function(iWeeks As Integer) New cls_TMS_DelivCycleSetup With {.StartDate = Today.AddDays(-10), .NumCycleWeeks = iWeeks,
            .Monday_Valid = DBConnector.YesNoType.Yes, .Tuesday_Valid = DBConnector.YesNoType.Yes, .Wednesday_Valid = DBConnector.YesNoType.Yes, .Thursday_Valid = DBConnector.YesNoType.Yes,
            .Friday_valid = DBConnector.YesNoType.Yes, .Saturday_valid = DBConnector.YesNoType.Yes, .Sunday_valid = DBConnector.YesNoType.Yes}
        Assert.True(clsDelivCycleSetup.InsertTMS_DelivCycleSetup(fnAllDays(1), typConnection))
        Dim typCycle As cls_TMS_DelivCycleSetup = clsDelivCycleSetup.GetTMS_DelivCycleSetup("", typConnection)
        typCycle.NumCycleWeeks = 2
        Assert.True(clsDelivCycleSetup.UpdateTMS_DelivCycleSetup(typCycle, typConnection))
        typCycle = clsDelivCycleSetup.GetTMS_DelivCycleSetup(" WHERE [ID] = " & typCycle.ID, typConnection)
        Assert.Equal(2, typCycle.NumCycleWeeks)

        ' Ten days into a fourteen-day cycle: today is day 11, and day 1 comes again in four days.
        Dim dtvSchedule As DataView = clsDelivCycleSetup.GetExampleSchedule(typCycle, typConnection)
        Assert.Equal(14, dtvSchedule.Count)
        Assert.Equal(Today, CDate(dtvSchedule(0)("ExampleDate")))
        Assert.Equal({"11", "12", "13", "14", "01"}, Enumerable.Range(0, 5).Select(Function(i) dtvSchedule(i)("SequenceNo").ToString).ToArray())
        Assert.Equal({10, 11, 12, 13, 0}, Enumerable.Range(0, 5).Select(Function(i) CInt(dtvSchedule(i)("OffsetDays"))).ToArray())
        ' A cycle that starts in the future lists nothing yet.
        typCycle.StartDate = Today.AddDays(3)
        Assert.Equal(0, clsDelivCycleSetup.GetExampleSchedule(typCycle, typConnection).Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASavedSelectionIsChangedAndGetsAnotherField()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typSelection As New cls_SelectionHeader With {.ProgramsReference = "frmDebtorListing", .Code = "NSW", .Description = "NSW customers"}
        typSelection.SelectionDetails.Add(New cls_SelectionDetail With {.ProgramsFieldName = "StateCode", .FieldDescription = "State", .SelectionType = "=", .Value1 = "NSW", .Active = 1})
        Assert.True(clsSelectionHeader.InsertSelectionHeader(typSelection, typConnection))

        Dim typRead As cls_SelectionHeader = clsSelectionHeader.GetSelectionHeader(typSelection.ID, typConnection, True)
        typRead.Description = "NSW and ACT customers"
        typRead.SelectionDetails(0).SelectionType = "IN"
        typRead.SelectionDetails(0).Value2 = "ACT"
        typRead.SelectionDetails.Add(New cls_SelectionDetail With {.ProgramsFieldName = "Active", .FieldDescription = "Active", .SelectionType = "=", .Value1 = "1", .Active = 1})
        Assert.True(clsSelectionHeader.UpdateSelectionHeader(typRead, typConnection))

        Dim typAgain As cls_SelectionHeader = clsSelectionHeader.GetSelectionHeader(typSelection.ID, typConnection, True)
        Assert.Equal("NSW and ACT customers", typAgain.Description)
        Assert.Equal({"StateCode IN NSW ACT", "Active = 1 "}, typAgain.SelectionDetails.OrderBy(Function(d) d.ID).Select(Function(d) d.ProgramsFieldName & " " & d.SelectionType & " " & d.Value1 & " " & d.Value2).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADaysUnavailabilityIsChangedAndLookedUpByDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lHolidayID As Long = TestDatabase.AddParam(typConnection, "UNAVAILABLE_REASON", "HOLIDAY", 0)
        Dim lStocktakeID As Long = TestDatabase.AddParam(typConnection, "UNAVAILABLE_REASON", "STOCKTAKE", 0)
        Assert.True(clsUnavailableDates.Insert_UnavailableDates(New cls_UnavailableDates With {.WarehouseID = 3, .UnavailReasonID = lHolidayID, .DateDayUnavail = #1/26/2027#, .Active = 1, .TypeID = e_UnavailableDateType.FML}, typConnection))

        Dim typDay As cls_UnavailableDates = clsUnavailableDates.GetUnavailableStatus_ByDate(New cls_UnavailableDates With {.WarehouseID = 3, .DateDayUnavail = #1/26/2027#}, typConnection, False)
        Assert.Equal(lHolidayID, typDay.UnavailReasonID)
        typDay.UnavailReasonID = lStocktakeID
        typDay.PercentDayUnavail = 50
        Assert.True(clsUnavailableDates.Update_UnavailableDates(typDay, typConnection))

        typDay = clsUnavailableDates.GetUnavailableStatus_ByDate(New cls_UnavailableDates With {.WarehouseID = 3, .DateDayUnavail = #1/26/2027#}, typConnection, False)
        Assert.Equal(lStocktakeID, typDay.UnavailReasonID)
        Assert.Equal(50.0, typDay.PercentDayUnavail)
        ' Another warehouse's day, or a day with nothing stored, is available.
        Assert.Equal(0L, clsUnavailableDates.GetUnavailableStatus_ByDate(New cls_UnavailableDates With {.WarehouseID = 4, .DateDayUnavail = #1/26/2027#}, typConnection, False).ID)
        Dim typFree As cls_UnavailableDates = clsUnavailableDates.GetUnavailableStatus_ByDate(New cls_UnavailableDates With {.WarehouseID = 3, .DateDayUnavail = #1/27/2027#}, typConnection, False)
        Assert.Equal("0 0", typFree.ID & " " & typFree.UnavailReasonID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADebtorsDefaultReceiverIsFoundAndARunsDropsAreReordered()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim lstIDs As New List(Of Long)
        For Each sCode In {"NTH", "STH", "EST"}
            Dim typParty As New cls_SenderReceiver With {.Code = sCode, .Name = sCode & " store", .DebtorID = If(sCode = "EST", 6, 5), .DeliveryRunID = 9, .DropSequence = lstIDs.Count + 1}
            typParty.Address = New cls_Address With {.Address = "1 " & sCode & " Street", .Suburb = "Maitland", .Postcode = "2320"}
            Assert.True(clsSenderReceiver.InsertSenderReceiver(typParty, typConnection))
            lstIDs.Add(typParty.ID)
        Next

        ' Two receivers and none marked as the default: no default. The only receiver of a debtor is its default.
        Assert.Equal(0L, clsSenderReceiver.GetDefaultSenderReceiverID(5, True, typConnection))
        Assert.Equal(lstIDs(2), clsSenderReceiver.GetDefaultSenderReceiverID(6, True, typConnection))
        Add(typConnection, "UPDATE [SenderReceiver] SET [DebtorDefault] = 1 WHERE [ID] = @p0", lstIDs(1))
        Assert.Equal(lstIDs(1), clsSenderReceiver.GetDefaultSenderReceiverID(5, True, typConnection))
        ' Another receiver made the default finds the one it replaces.
        Assert.Equal(lstIDs(1), clsSenderReceiver.GetDefaultSenderReceiverID(5, True, typConnection, lstIDs(0)))
        Dim lExistID As Long
        Assert.True(clsSenderReceiver.IsExist_SenderReceiver("STH", 5, True, typConnection, 0, lExistID))
        Assert.Equal(lstIDs(1), lExistID)
        Assert.False(clsSenderReceiver.IsExist_SenderReceiver("STH", 6, True, typConnection))

        ' The run's drops in reverse order.
        Dim dtbDrops As New DataTable
        dtbDrops.Columns.Add("ID", GetType(Long))
        dtbDrops.Columns.Add("DropSequence", GetType(Integer))
        For i As Integer = 0 To 2
            dtbDrops.Rows.Add(lstIDs(i), 3 - i)
        Next
        Assert.True(clsSenderReceiver.UpdateDropSequenceNumbers(9, dtbDrops.DefaultView, typConnection))
        Assert.Equal({3, 2, 1}, lstIDs.Select(Function(l) clsSenderReceiver.GetSenderReceiver(l, typConnection).DropSequence).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACycleCountIsChangedLosesAProductAndIsCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        TestDatabase.AddAutoNumber(typConnection, "CYCLE_COUNT_NUMBER", "WMS_CycleCountHeader", "CountNumber", "CC")
        Dim typCount As New cls_WMS_CycleCountHeader With {.CountDate = #3/2/2026#, .WarehouseID = 2, .Active = DBConnector.YesNoType.Yes}
        typCount.CycleCountLines.Add(New cls_WMS_CycleCountLine With {.ProductID = 7})
        typCount.CycleCountLines.Add(New cls_WMS_CycleCountLine With {.ProductID = 8})
        Assert.True(clsCycleCountHeader.InsertWMS_CycleCountHeader(typCount, typConnection))

        ' Moved to another day, with a third product.
        Dim typRead As cls_WMS_CycleCountHeader = clsCycleCountHeader.GetWMS_CycleCountHeader(typCount.ID, typConnection)
        typRead.CountDate = #3/9/2026#
        typRead.CycleCountLines.Add(New cls_WMS_CycleCountLine With {.ProductID = 9})
        Assert.True(clsCycleCountHeader.UpdateWMS_CycleCountHeader(typRead, typConnection))
        Assert.Equal(#3/9/2026#, clsCycleCountHeader.GetWMS_CycleCountHeader(typCount.ID, typConnection).CountDate)
        Dim sLines As String = "SELECT [ProductID] FROM [WMS_CycleCountLine] WHERE [CycleCountID] = @p0 ORDER BY [ProductID]"
        Dim fnLines = Function() typConnection.dbcConnector.GetDataTable(sLines, New Hashtable From {{"@p0", typCount.ID}}).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray()
        Assert.Equal({7L, 8L, 9L}, fnLines())
        Assert.Equal(typCount.ID, clsCycleCountLine.GetWMS_CycleCountLine(" WHERE [ProductID] = 9", typConnection).CycleCountID)

        ' One product taken off leaves the count open; cancelled, it has no lines and is closed.
        Assert.True(clsCycleCountHeader.RemoveProductLine(typCount.ID, 7, 0, typConnection))
        Assert.Equal({8L, 9L}, fnLines())
        Assert.Equal(DBConnector.YesNoType.Yes, clsCycleCountHeader.GetWMS_CycleCountHeader(typCount.ID, typConnection).Active)
        Assert.True(clsCycleCountHeader.CancelCycleCount(typCount.ID, typConnection))
        Assert.Empty(fnLines())
        Assert.Equal(DBConnector.YesNoType.No, clsCycleCountHeader.GetWMS_CycleCountHeader(typCount.ID, typConnection).Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStandingJournalAndOneOfItsLinesAreChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsStandingJNLHeader.InsertFMS_StandingJNLHeader(New cls_FMS_StandingJNLHeader With {.StandingJNLCode = "RENT", .JournalDescription = "Monthly rent", .Amount = 1200, .Active = 1}, typConnection))
        Dim typHeader As cls_FMS_StandingJNLHeader = clsStandingJNLHeader.GetFMS_StandingJNLHeader(" WHERE [StandingJNLCode] = 'RENT'", typConnection)
        Assert.True(clsStandingJNLDetail.InsertFMS_StandingJNLDetail(New cls_FMS_StandingJNLDetail With {.JournalHeaderID = typHeader.ID, .JournalLineNo = 1, .GL_AccountID = 61, .Amount = 1200, .Description = "Rent"}, typConnection))
        Dim lLineID As Long = clsStandingJNLDetail.GetFMS_StandingJNLDetail(" WHERE [JournalHeaderID] = " & typHeader.ID, typConnection).ID

        typHeader.JournalDescription = "Monthly rent, new lease"
        typHeader.Amount = 1300
        Assert.True(clsStandingJNLHeader.UpdateFMS_StandingJNLHeader(typHeader, typConnection))
        Dim typLine As cls_FMS_StandingJNLDetail = clsStandingJNLDetail.GetFMS_StandingJNLDetail(lLineID, typConnection)
        typLine.Amount = 1300
        typLine.Description = "Rent, new lease"
        Assert.True(clsStandingJNLDetail.UpdateFMS_StandingJNLDetail(typLine, typConnection))

        Dim typRead As cls_FMS_StandingJNLHeader = clsStandingJNLHeader.GetFMS_StandingJNLHeader(typHeader.ID, typConnection)
        Assert.Equal("Monthly rent, new lease 1300", typRead.JournalDescription & " " & typRead.Amount)
        Dim typLines() As cls_FMS_StandingJNLDetail = clsStandingJNLDetail.GetStandingJNLDetail(lLineID, typConnection)
        Assert.Equal("Rent, new lease 1300 61", typLines.Single().Description & " " & typLines.Single().Amount & " " & typLines.Single().GL_AccountID)
        Assert.Empty(clsStandingJNLDetail.GetStandingJNLDetail(lLineID + 1, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AFittedTyresInspectionIsSavedWithTheKilometresItHasRun()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typType As cls_TMS_TyreType = Nothing
        Dim typTyre As cls_TMS_Tyre = FleetJobsTests.SaveTyre(typConnection, typType)
        Dim lTruckID As Long = Add(typConnection, "INSERT INTO [Fleet] ([FleetNo], [RegistrationNo]) VALUES ('T001', 'ABC123')")
        Assert.True(clsTyreMovement.InsertTMS_TyreMovement(New cls_TMS_TyreMovement With {.TyreID = typTyre.ID, .FleetID = lTruckID, .DateIn = #3/2/2026 08:00#, .ActualOdomStart = 120000, .IndicatedOdomStart = 120000,
                                                                                          .TreadDepthStart = 22, .TreadDepthCurrent = 22, .CurrentPosition = 3}, typConnection))

        ' Inspected on the truck at 123500 km with 20 mm of tread left.
        Dim typMovement As cls_TMS_TyreMovement = clsTyreMovement.GetTMS_TyreMovement(typTyre.ID, lTruckID, typConnection)
        typMovement.ActualOdomLast = 123500
        typMovement.IndicatedOdomLast = 123500
        typMovement.TreadDepthCurrent = 20
        Assert.True(clsTyreMovement.UpdateMovements({typMovement}, True, typConnection))

        Assert.Equal(20, clsTyreMovement.GetTMS_TyreMovement(typMovement.ID, typConnection).TreadDepthCurrent)
        Dim typRead As cls_TMS_Tyre = clsTyre.GetTMS_Tyre(typTyre.ID, typConnection)
        Assert.Equal("20 3500 3", typRead.CurrentTreadDepth & " " & typRead.CurrentMovement & " " & typRead.CurrentPosition)
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [TMS_OdometerReading] WHERE [FleetID] = @p0", New Hashtable From {{"@p0", lTruckID}}).Rows.Count)
        Assert.True(clsTyreMovement.UpdateMovements({}, True, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADowntimeRecordIsCorrectedAndRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsDowntime.InsertFML_Downtime(New cls_FML_Downtime With {.WorkCentreID = 4, .ShiftID = 2, .ShiftStartTime = #3/2/2027 6:00:00 AM#, .StartTime = #3/2/2027 9:15:00 AM#,
                                                                           .EndTime = #3/2/2027 9:45:00 AM#, .DurationMinutes = 30, .Reason = "Pump blocked"}, typConnection))
        Dim typStop As cls_FML_Downtime = clsDowntime.GetFML_Downtime(typConnection.dbcConnector.Identity, typConnection)
        typStop.EndTime = #3/2/2027 10:05:00 AM#
        typStop.DurationMinutes = 50
        Assert.True(clsDowntime.UpdateFML_Downtime(typStop, typConnection))
        Dim typRead As cls_FML_Downtime = clsDowntime.GetFML_Downtime(typStop.ID, typConnection)
        Assert.Equal(50L, typRead.DurationMinutes)
        Assert.Equal(#3/2/2027 10:05:00 AM#, typRead.EndTime)

        Assert.True(clsDowntime.DeleteFML_Downtime(typRead, typConnection))
        Assert.Equal(0L, clsDowntime.GetFML_Downtime(typStop.ID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnUnNumberIsCorrectedAndLookedUpWithItsClass()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFlammableID As Long = TestDatabase.AddParam(typConnection, "DG_CLASS", "3", 0)
        Assert.True(clsDangerousGoodsUNID.InsertDG_UNIDInfo(New cls_DG_UNIDInfo With {.ID = 1203, .UNIDText = clsDangerousGoodsUNID.MakeUNID(1203), .DGClassID = 2, .DGClassText = "2", .DGProperShippingDescription = "Petrol"}, typConnection))
        Dim typUNID As cls_DG_UNIDInfo = clsDangerousGoodsUNID.GetDG_UNIDInfo(1203, typConnection)
        typUNID.DGClassID = CInt(lFlammableID)
        typUNID.DGClassText = "3"
        typUNID.DGProperShippingDescription = "Motor spirit"
        Assert.True(clsDangerousGoodsUNID.UpdateDG_UNIDInfo(typUNID, typConnection))

        ' The consignment's line looks it up by its number and takes its class.
        Dim lID As Long, sCode As String = "UN 1203", sDescription As String = "", sClass As String = "", lClassID As Long
        Assert.True(New clsDangerousGoodsUNID().GetFullClassDetails(lID, sCode, sDescription, "", "", AdvancedTextBox.eSearchField.Code, typConnection, sClass, lClassID))
        Assert.Equal("1203 Motor spirit 3", lID & " " & sDescription & " " & sClass)
        Assert.Equal(lFlammableID, lClassID)
        Assert.False(New clsDangerousGoodsUNID().GetFullClassDetails(lID, "UN 9999", sDescription, "", "", AdvancedTextBox.eSearchField.Code, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACycleCountCategoryChangedToThePrincipalsDefaultTakesItFromTheOther()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typFirst As New cls_WMS_CycleCountCategory With {.Code = "A", .Description = "Fast movers", .PrincipalID = 3, .MinCounts = 12, .IsDefault = 1}
        Dim typSecond As New cls_WMS_CycleCountCategory With {.Code = "B", .Description = "Slow movers", .PrincipalID = 3, .MinCounts = 2}
        Assert.True(clsCycleCountCategory.InsertWMS_CycleCountCategory(typFirst, typConnection))
        Assert.True(clsCycleCountCategory.InsertWMS_CycleCountCategory(typSecond, typConnection))
        Assert.True(clsCycleCountCategory.DoesPrincipalHaveDefault(3, typConnection))
        Assert.False(clsCycleCountCategory.DoesPrincipalHaveDefault(4, typConnection))

        Dim typChanged As cls_WMS_CycleCountCategory = clsCycleCountCategory.GetWMS_CycleCountCategory(typSecond.ID, typConnection)
        typChanged.MinCounts = 4
        typChanged.IsDefault = 1
        Assert.True(clsCycleCountCategory.UpdateWMS_CycleCountCategory(typChanged, typConnection))
        Assert.Equal("4 1", clsCycleCountCategory.GetWMS_CycleCountCategory(typSecond.ID, typConnection).MinCounts & " " & CInt(clsCycleCountCategory.GetWMS_CycleCountCategory(typSecond.ID, typConnection).IsDefault))
        Assert.Equal(0, CInt(clsCycleCountCategory.GetWMS_CycleCountCategory(typFirst.ID, typConnection).IsDefault))
        Assert.True(clsCycleCountCategory.DoesPrincipalHaveDefault(3, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADepartmentMovedUnderAnotherIsFoundThere()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        For Each sCode In {"STORE", "GARDEN", "TOOLS"}
            Assert.True(clsDepartment.InsertWMS_Department(New cls_WMS_Department With {.Code = sCode, .Description = sCode, .Active = DBConnector.YesNoType.Yes}, typConnection))
        Next
        Dim lGardenID As Long = clsDepartment.GetWMS_Department(" WHERE [Code] = 'GARDEN'", typConnection).ID
        Dim typTools As cls_WMS_Department = clsDepartment.GetWMS_Department(" WHERE [Code] = 'TOOLS'", typConnection)
        typTools.ParentDepartmentID = lGardenID
        typTools.Description = "Garden tools"
        Assert.True(clsDepartment.UpdateWMS_Department(typTools, typConnection))

        Assert.Equal("Garden tools", clsDepartment.GetWMS_Department(typTools.ID, typConnection).Description)
        Assert.Equal({"GARDEN", "TOOLS"}, clsDepartment.FindAllChildDepartments(lGardenID, typConnection).Select(Function(d) d.Code).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APrincipalsChargingDefaultIsChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEachID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "EACH", 0)
        Dim lPalletID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "PALLET", 0)
        Assert.True(clsPrincipalDefault.InsertWMS_PrincipalDefault(New cls_PrincipalDefault With {.PrincipalID = 5, .WarehouseID = 1, .CustOrderChargingUOM = lEachID}, typConnection))

        Dim typDefault As cls_PrincipalDefault = clsPrincipalDefault.GetWMS_PrincipalDefault(" WHERE [PrincipalID] = 5", typConnection)
        typDefault.CustOrderChargingUOM = lPalletID
        Assert.True(clsPrincipalDefault.UpdateWMS_PrincipalDefault(typDefault, typConnection))
        Assert.Equal("PALLET", clsPrincipalDefault.GetPrincipalDefault(5, 1, 3, typConnection)._CO_ChargingUOMCode)
        Assert.Equal(lPalletID, clsPrincipalDefault.GetPrincipalDefault(typDefault.ID, typConnection).CustOrderChargingUOM)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheInstalledModulesAreListedAsActiveOrNot()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "MODULES_INSTALLED", 0)
        Dim lYesID As Long = TestDatabase.AddParam(typConnection, "YESNO", "YES", DBConnector.YesNoType.Yes)
        Dim lNoID As Long = TestDatabase.AddParam(typConnection, "YESNO", "NO", DBConnector.YesNoType.No)
        Assert.True(clsClientPreferences.InsertClientPreferences(New cls_ClientPreferences With {.GroupNameID = lGroupID, .FieldName = "icsTransport", .DefaultID = lYesID}, typConnection))
        Assert.True(clsClientPreferences.InsertClientPreferences(New cls_ClientPreferences With {.GroupNameID = lGroupID, .FieldName = "icsCRM", .DefaultID = lNoID}, typConnection))

        Dim hshModules As Hashtable = clsModulesInstalled.GetModuleNamesActive(typConnection)
        Assert.Equal(2, hshModules.Count)
        Assert.True(CBool(hshModules("icsTransport")))
        Assert.False(CBool(hshModules("icsCRM")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReceiversOpeningHoursAreChangedFromTypedTimes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lMondayID As Long = TestDatabase.AddParam(typConnection, "DAYOFWEEK", "MON", 2)
        Assert.True(clsOpenTimes.InsertOpenTimes(New cls_OpenTimes With {.Type = ReferenceType.SENDERRECEIVER, .SenderReceiverID = 15, .StartDayID = lMondayID, .EndDayID = lMondayID,
                                                                         .StartTime = #8:00:00 AM#, .EndTime = #5:00:00 PM#, .Description = "Weekday"}, typConnection))

        ' Typed as the grid takes them: "7.3" is half past seven, "18" six in the evening.
        Dim typHours As cls_OpenTimes = clsOpenTimes.GetOpenTimes(" WHERE OT.[SenderReceiverID] = 15", typConnection)
        typHours.StartTime = clsOpenTimes.TimeToDate(typConnection, "7.3")
        typHours.EndTime = clsOpenTimes.TimeToDate(typConnection, "18")
        Assert.True(clsOpenTimes.UpdateOpenTimes(typHours, typConnection))

        Dim typRead As cls_OpenTimes = clsOpenTimes.GetOpenTimes(" WHERE OT.[ID] = " & typHours.ID, typConnection)
        Assert.Equal("07:30 18:00 MON", typRead.StartTime.ToString("HH:mm") & " " & typRead.EndTime.ToString("HH:mm") & " " & typRead._StartDayCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnIntervalReadingIsCorrectedAndTheRecordSignedOffAndBothAreLogged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        TestDatabase.AddParam(typConnection, "USER_UPDATE_LOG_REF_TYPE", "FML_QC_INTERVAL", eUserUpdateReferenceType.FML_QC_IntervalHeader)
        TestDatabase.AddParam(typConnection, "USER_UPDATE_LOG_REF_TYPE", "FML_QC_INTERVAL_LINE", eUserUpdateReferenceType.FML_QC_IntervalLine)
        Dim typRecord As New cls_FML_QCIntervalRecord With {.WorkCentreID = 4, .ShiftID = 2, .BatchCardID = 9, .QuestionSetID = 3, .AnswerDate = #3/2/2027#,
                                                           .IntervalStartTime = #3/2/2027 6:00:00 AM#, .IntervalMinutes = 30, .NumberOfIntervals = 16}
        Assert.True(clsQCIntervalRecord.InsertFML_QCIntervalRecord(typRecord, typConnection))
        Dim typLine As New cls_FML_QCIntervalRecordLine With {.FML_QCIntervalRecordID = typRecord.ID, .QuestionID = 7, .QuestionSetLineNo = 1}
        For iInterval As Integer = 0 To cls_FML_QCIntervalRecordLine.kiNumberIntervalColumns - 1
            typLine.atypInterval(iInterval) = New cls_FML_QCIntervalRecordLine.clsQCReading With {.Text = If(iInterval < 2, CStr(20 + iInterval), "")}
        Next
        Assert.True(clsQCIntervalRecordLine.InsertFML_QCIntervalRecordLine(typLine, typConnection))

        ' The second reading is corrected, then a supervisor signs the record off.
        Dim typRead As cls_FML_QCIntervalRecordLine = clsQCIntervalRecordLine.GetFML_QCIntervalRecordLine(typLine.ID, typConnection)
        typRead.atypInterval(1).Text = "25"
        typRead._abValueChanged(1) = True
        Assert.True(clsQCIntervalRecordLine.UpdateFML_QCIntervalRecordLine(typRead, typConnection))
        Dim typSigned As cls_FML_QCIntervalRecord = clsQCIntervalRecord.GetFML_QCIntervalRecord(typRecord.ID, typConnection)
        typSigned.SupervisorSignID = 5
        typSigned.SupervisorSignDate = #3/2/2027 2:00:00 PM#
        Assert.True(clsQCIntervalRecord.UpdateFML_QCIntervalRecord(typSigned, typConnection))

        Assert.Equal({"20", "25"}, {clsQCIntervalRecordLine.GetFML_QCIntervalRecordLine(typLine.ID, typConnection).atypInterval(0).Text, clsQCIntervalRecordLine.GetFML_QCIntervalRecordLine(typLine.ID, typConnection).atypInterval(1).Text})
        Assert.Equal(5L, clsQCIntervalRecord.GetFML_QCIntervalRecord(typRecord.ID, typConnection).SupervisorSignID)
        ' Created twice; the line saved, and its second reading; the record signed off by the supervisor.
        Dim dtbLog As DataTable = typConnection.dbcConnector.GetDataTable("SELECT L.[ReferenceSubID], L.[UpdateUserID], P.[Code] FROM [UserUpdateLog] AS L INNER JOIN [Param] AS P ON P.[ID] = L.[UserUpdateTypeID] ORDER BY L.[ID]")
        Assert.Equal({"0 CREATED", "0 CREATED", "0 SAVED", "2 SAVED", "0 SUPERVISOR"}, dtbLog.Rows.Cast(Of DataRow).Select(Function(r) r("ReferenceSubID") & " " & r("Code")).ToArray())
        Assert.Equal(5L, CLng(dtbLog.Rows(4)("UpdateUserID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
