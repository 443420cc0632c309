''' <summary>
''' The shared classes: branches, child companies, stored statements and their
''' release script, the dangerous goods matrix, extra costs, the trigger queue, equipment, delivery cycles,
''' selections, unavailable days, receivers, cycle counts and standing journals, each run from its public calls on
''' the stand-in. The rest of the class is in SharedClassRecordChangesTests.OperationsAndCosting.vb.
''' </summary>
Partial Public Class SharedClassRecordChangesTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            ' The keys are built from the index, so they never collide in the Hashtable. One key
            ' can still appear more than once in the SQL, as the branch inserts below do with @p0.
            colParameters.Add("@p" & i, oValues(i))
        Next
        ' When the connector holds no exception, the null-conditional gives Nothing, and the
        ' assert then has no message.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        ' Identity is read straight after the statement. The callers that run an UPDATE ignore it.
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub ABranchIsSavedWithItsAddressAndContactsFoundByCodeAndRenamed()
        ' The branch and receiver tests save addresses, and both use this connection instead of
        ' TestDatabase.Connect.
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typBranch As New cls_Branch With {.Code = "BNE", .Name = "Brisbane", .ContactPerson = "Sam", .Active = 1}
        typBranch.Address = New cls_Address With {.Address = "2 Quay Street", .Suburb = "Brisbane City", .Postcode = "4000"}
        typBranch.Telephone = {New cls_Telephone With {.TelephoneNo = "07 3000 0000", .IsDefault = 1}}
        typBranch.Email = {New cls_Email With {.EmailAddress = "bne@example.com", .IsDefault = 1}}

        Assert.True(clsBranch.InsertBranch(typBranch, typConnection))
        ' IsExist_Branch takes an optional ID to leave out of the search. With no ID the new
        ' branch counts as a duplicate code. With its own ID, as in the next check, it does not,
        ' which is what a rename of that same record needs.
        Assert.True(clsBranch.IsExist_Branch("BNE", typConnection))
        Dim typRead As cls_Branch = clsBranch.GetBranch(" WHERE [Code] = 'BNE'", typConnection)
        Assert.False(clsBranch.IsExist_Branch("BNE", typConnection, typRead.ID))
        Assert.Equal("Sam", typRead.ContactPerson)
        Assert.Equal("Brisbane City", typRead.Address.Suburb)
        ' Phones are stored apart from the branch and are read back by ReferenceType.BRANCH and
        ' the branch ID. Only the first row is checked here.
        Assert.Equal("07 3000 0000", clsTelephone.GetTelephone(typConnection, ReferenceType.BRANCH, typRead.ID).Tables(0).Rows(0)("TelephoneNo"))
        Assert.Equal("bne@example.com", clsEmail.GetEmails(ReferenceType.BRANCH, typRead.ID, typConnection).Single().EmailAddress)

        ' The branch screen hands its phone and e-mail grids back with the record.
        typRead.Name = "Brisbane North"
        ' The test asserts only that the update succeeds and the name changes. It does not check
        ' what becomes of the stored phone and e-mail rows after the empty arrays are passed.
        typRead.Telephone = {}
        typRead.Email = {}
        Assert.True(clsBranch.UpdateBranch(typRead, typConnection, ICS_Enums.enumFormOpeningMode.FormMode_EDIT))
        Assert.Equal("Brisbane North", clsBranch.GetBranch(typRead.ID, typConnection).Name)
        ' An empty message history means nothing was logged through the handler during the whole
        ' test. Every test ends with this check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AChildCompanyIsMovedToAnotherDatabaseAndLocationAndThenRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The location IDs come back from Add's Identity call. The child company and the location
        ' checks below use them.
        Dim lFirstID As Long = Add(typConnection, "INSERT INTO [FMS_GL_Location] ([Code], [Description]) VALUES ('BNE', 'Brisbane')")
        Dim lSecondID As Long = Add(typConnection, "INSERT INTO [FMS_GL_Location] ([Code], [Description]) VALUES ('SYD', 'Sydney')")
        ' Two separate databases, so the update below can move the child from one to the other.
        Dim sFirstDatabase As String = TestDatabase.CreateDatabase()
        Dim sSecondDatabase As String = TestDatabase.CreateDatabase()
        Dim sPassword As String = "secret"
        Dim objCrypto As New CommonLibrary.Encryption("CommonLibrary.Encryption")
        objCrypto.Encrypt(sPassword)
        Dim typChild As New cls_CompanyChild With {.CompanyCode = "BNE", .IPAddress = "localhost", .DatabaseName = sFirstDatabase, .UserName = "sa",
                                                  .Password = sPassword, .GLLocationID = lFirstID, .EmailAddress = "bne@acme.test"}
        Assert.True(clsCompanyChild.InsertCompanyChild(typChild, typConnection))
        ' An exclusion ID of 0 leaves nothing out, so the new code is found. Passing the child's
        ' own ID leaves it out, so the next check is False.
        Assert.True(clsCompanyChild.IsExist_CompanyChild("BNE", 0, typConnection))
        Assert.False(clsCompanyChild.IsExist_CompanyChild("BNE", typChild.ID, typConnection))
        ' The database check goes by server address and database name. The zeros fill its
        ' exclusion arguments.
        Assert.True(clsCompanyChild.IsExist_CompanyChildDatabase("localhost", 0, sFirstDatabase, 0, typConnection))
        Assert.True(clsCompanyChild.IsLocationUsed(lFirstID, 0, typConnection))
        ' An unknown code gives -1 here, not 0. The extra cost lookup further down returns 0 for
        ' an unknown code, so callers must test each lookup against its own value.
        Assert.Equal(typChild.ID, clsCompanyChild.GetCompanyChildIDFromCode("BNE", typConnection.dbcConnector, typConnection))
        Assert.Equal(-1L, clsCompanyChild.GetCompanyChildIDFromCode("SYD", typConnection.dbcConnector, typConnection))

        ' The child company moves to another database and another location.
        Dim typMoved As cls_CompanyChild = clsCompanyChild.GetCompanyChild(typChild.ID, typConnection)
        typMoved.DatabaseName = sSecondDatabase
        typMoved.GLLocationID = lSecondID
        ' The update carries the move into the databases themselves. Afterwards the first database
        ' has no parent record (ID 0), and the second holds a parent with the child's company
        ' code.
        Assert.True(clsCompanyChild.UpdateCompanyChild(typMoved, typConnection))
        Dim typFirstConnection As clsConnectionVars = TestDatabase.Connect(sFirstDatabase)
        Dim typSecondConnection As clsConnectionVars = TestDatabase.Connect(sSecondDatabase)
        Assert.Equal(0L, clsCompanyParent.GetCompanyParent(typFirstConnection).ID)
        Assert.Equal("BNE", clsCompanyParent.GetCompanyParent(typSecondConnection).CompanyCode)
        Dim sFlags As String = "SELECT [IsChildLocation] FROM [FMS_GL_Location] ORDER BY [ID]"
        ' Rows come back ordered by ID, and Brisbane was inserted first. {0, 1} therefore means
        ' only Sydney, the location the child now uses, is flagged as a child location, and the
        ' flag on Brisbane has been cleared.
        Assert.Equal({0, 1}, typConnection.dbcConnector.GetDataTable(sFlags).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray())
        Assert.False(clsCompanyChild.IsLocationUsed(lFirstID, 0, typConnection))
        ' GetCompanyChildren takes the connector typed as DBConnector.SQLServer, hence the cast.
        ' Single() also proves there is exactly one child, now pointing at the second database.
        Assert.Equal(sSecondDatabase, clsCompanyChild.GetCompanyChildren(CType(typConnection.dbcConnector, DBConnector.SQLServer), typConnection).Single().DatabaseName)

        ' Removed: its database forgets the parent and the location is free again.
        Assert.True(clsCompanyChild.DeleteCompanyChild(typChild.ID, typConnection))
        Assert.Equal(0L, clsCompanyParent.GetCompanyParent(typSecondConnection).ID)
        Assert.Equal({0, 0}, typConnection.dbcConnector.GetDataTable(sFlags).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray())
        Assert.False(clsCompanyChild.HasChildren(typConnection))
        ' The three histories are joined, so this passes only if all three connections logged
        ' nothing.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory() & typFirstConnection.chlHandler.GetMessageHistory() & typSecondConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStoredStatementRunsWithItsConditionsAndItsReleaseScriptRebuildsItElsewhere()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The stored statement carries a %Active% placeholder in its text, which is bound as @p0.
        ' Its Order_By column is kept separately, as '[Code]'.
        Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title], [Notes]) VALUES ('frmBranchListing', @p0, '[Code]', 'Branches', 'Active branches')",
            "SELECT [Code], [Name] FROM [Branch] WHERE [Active] = %Active%")
        ' The two grid columns get positions 1 and 2. The release script below must reproduce them
        ' in that order.
        Assert.True(clsGridInfo.SaveGridInfo({New cls_GridInfo With {.Name = "frmBranchListing", .DBFieldName = "Code", .HeaderText = "Code", .ColWidth = 80, .Position = 1},
                                             New cls_GridInfo With {.Name = "frmBranchListing", .DBFieldName = "Name", .HeaderText = "Branch", .ColWidth = 200, .Position = 2}}, typConnection))
        For Each sCode In {"SYD", "BNE", "OLD"}
            ' @p0 fills both Code and Name. OLD is the only inactive branch.
            Add(typConnection, "INSERT INTO [Branch] ([Code], [Name], [Active]) VALUES (@p0, @p0, @p1)", sCode, If(sCode = "OLD", 0, 1))
        Next

        Assert.True(clsGridInfo.CheckExists_SQL_Statements("frmBranchListing", typConnection))
        Assert.False(clsGridInfo.CheckExists_SQL_Statements("frmNoListing", typConnection))
        Assert.Equal("Branches", clsGridInfo.GetSQLStatements("WHERE [Name] LIKE 'frmBranch%'", typConnection).Single().Title)
        ' The dictionary replaces %Active% with 1, which drops OLD. The stored Order_By then sorts
        ' BNE ahead of SYD even though SYD was inserted first.
        Dim dtsResult As DataSet = clsGridInfo.GetGridConfigResult("frmBranchListing", New Dictionary(Of String, String) From {{"%Active%", "1"}}, "", typConnection)
        Assert.Equal({"BNE", "SYD"}, dtsResult.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Code").ToString).ToArray())

        ' The release script, run on another database, puts the statement and its columns there.
        Dim sScript As String = Path.GetTempFileName()
        Try
            clsGridInfo.CreateGrid_ReleaseScript("frmBranchListing", sScript, typConnection)
            Dim typOther As clsConnectionVars = TestDatabase.Connect()
            ' The script is split on its GO--RUNTOLINE separators, and empty or blank pieces are
            ' skipped. Each batch runs on its own on a second database, and every batch must
            ' succeed.
            For Each sBatch In File.ReadAllText(sScript).Split({"GO--RUNTOLINE"}, StringSplitOptions.RemoveEmptyEntries).Where(Function(s) s.Trim <> "")
                Assert.True(typOther.dbcConnector.ExecSQL(sBatch), typOther.dbcConnector.GetErrorException()?.Message)
            Next
            Dim typStatement As cls_SQLStatements = clsGridInfo.GetSQLStatement("WHERE [Name] = 'frmBranchListing'", typOther)
            Assert.Equal("[Code]", typStatement.Order_By)
            Assert.Equal("Active branches", typStatement.Notes)
            ' Header text and width are paired in position order, so the copied columns keep both
            ' their sizes and their sequence.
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
        ' Two entries forbid a pair of classes and one forbids a pair of UN numbers. The unused
        ' fields of each entry are left at their defaults.
        Dim lstMatrix As New List(Of cls_TMS_DGMatrix) From {
            New cls_TMS_DGMatrix With {.DGClassID1 = 3, .DGClassID2 = 8},
            New cls_TMS_DGMatrix With {.DGClassID1 = 2, .DGClassID2 = 5},
            New cls_TMS_DGMatrix With {.DGUNIDNumber1 = "1203", .DGUNIDNumber2 = "1789"}}
        Assert.True(clsDGMatrix.SaveDGMatrixEntries(lstMatrix, typConnection))

        ' The class 2/5 entry is dropped and the 3/8 entry becomes 3/6.
        Dim typFirst As cls_TMS_DGMatrix = clsDGMatrix.GetTMS_DGMatrix(" WHERE [DGClassID1] = 3", typConnection)
        Dim typSecond As cls_TMS_DGMatrix = clsDGMatrix.GetTMS_DGMatrix(" WHERE [DGClassID1] = 2", typConnection)
        ' Setting _IsDeleted and passing the entry through SaveDGMatrixEntries removes it. The
        ' same call that inserts entries also deletes them.
        typSecond._IsDeleted = True
        Assert.True(clsDGMatrix.SaveDGMatrixEntries(New List(Of cls_TMS_DGMatrix) From {typSecond}, typConnection))
        typFirst.DGClassID2 = 6
        Assert.True(clsDGMatrix.UpdateTMS_DGMatrix(typFirst, typConnection))
        Assert.Equal(6L, clsDGMatrix.GetTMS_DGMatrix(typFirst.ID, typConnection).DGClassID2)
        ' Reading a deleted ID gives back an object whose ID is 0 rather than Nothing.
        Assert.Equal(0L, clsDGMatrix.GetTMS_DGMatrix(typSecond.ID, typConnection).ID)

        ' The load has classes 3 and 6, which now form a forbidden pair, so the combination is
        ' rejected. UN number 1090 is in no entry.
        Assert.False(clsDGMatrix.ValidateDGCombinations(New List(Of Long) From {3, 6, 9}, New List(Of String) From {"1090"}, typConnection))
        ' 2 with 5 is no longer forbidden, and 3 with 8 became 3 with 6. Classes 2, 5 and 8
        ' therefore pass, and 1203 alone matches only half of a pair.
        Assert.True(clsDGMatrix.ValidateDGCombinations(New List(Of Long) From {2, 5, 8}, New List(Of String) From {"1203"}, typConnection))
        ' Class 9 is harmless, but 1789 and 1203 together complete the UN-number entry, so the
        ' load is rejected.
        Assert.False(clsDGMatrix.ValidateDGCombinations(New List(Of Long) From {9}, New List(Of String) From {"1789", "1203"}, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnExtraCostIsFoundByItsPricingCodeAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddParam creates the pricing code and returns its ID, which links the extra cost to it.
        Dim lPricingID As Long = TestDatabase.AddParam(typConnection, "PRICING_CODE", "TOLL", 0)
        Assert.True(clsExtraCost.InsertTMS_ExtraCost(New cls_TMS_ExtraCost With {.Code = "TOLL", .Description = "Road toll", .GLAccountID = 61, .PricingCodeID = lPricingID}, typConnection))
        ' The lookup goes by the pricing code's text, and a code with no extra cost gives 0. The
        ' lookup after it goes by the pricing code's ID instead.
        Dim lTollID As Long = clsExtraCost.GetTMS_ExtraCostIDFromPricingCode("TOLL", typConnection)
        Assert.NotEqual(0L, lTollID)
        Assert.Equal(0L, clsExtraCost.GetTMS_ExtraCostIDFromPricingCode("WAIT", typConnection))
        Assert.Equal(lTollID, clsExtraCost.GetTMS_ExtraCostPricingCodeID(lPricingID, typConnection).ID)
        Assert.True(clsExtraCost.IsExist_TMS_ExtraCost("TOLL", typConnection))
        ' Leaving out the record's own ID, no other extra cost uses TOLL.
        Assert.False(clsExtraCost.IsExist_TMS_ExtraCost("TOLL", typConnection, lTollID))

        Dim typToll As cls_TMS_ExtraCost = clsExtraCost.GetTMS_ExtraCost(lTollID, typConnection)
        typToll.Description = "Motorway toll"
        typToll.ApplyFuelLevy = DBConnector.YesNoType.Yes
        Assert.True(clsExtraCost.UpdateTMS_ExtraCost(typToll, typConnection))
        Dim typRead As cls_TMS_ExtraCost = clsExtraCost.GetTMS_ExtraCost(lTollID, typConnection)
        Assert.Equal("Motorway toll", typRead.Description)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.ApplyFuelLevy)
        ' The GL account was not touched by the edit, and it must survive the update unchanged.
        Assert.Equal(61L, typRead.GLAccountID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AQueuedChangeIsCorrectedAndListed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both entries are identical except for the manifest line they refer to. That lets the
        ' check below tell them apart by ReferenceID alone.
        For Each lLine In {31L, 32L}
            Assert.True(clsTriggerQueue.InsertTriggerQueue(New cls_TriggerQueue With {.ReferenceTypeEnum = e_TriggerReferenceType.ManifestLine, .ReferenceID = lLine, .FieldName = "TrackingStatusID",
                                                                                   .OldValue = "2", .NewValue = "5", .LogDateTime = #2026-05-04 10:30:00#, .UserID = 3}, typConnection))
        Next
        ' The filter is a full WHERE clause, with its leading space, appended by the method.
        Dim typQueued As cls_TriggerQueue = clsTriggerQueue.GetTriggerQueue(" WHERE [ReferenceID] = 32", typConnection)
        typQueued.NewValue = "6"
        Assert.True(clsTriggerQueue.UpdateTriggerQueue(typQueued, typConnection))

        Assert.Equal("6", clsTriggerQueue.GetTriggerQueue(typQueued.ID, typConnection).NewValue)
        Dim lstQueue As List(Of cls_TriggerQueue) = clsTriggerQueue.GetTriggerQueueList(" WHERE [FieldName] = 'TrackingStatusID' ORDER BY [ReferenceID]", "", typConnection)
        ' ORDER BY ReferenceID puts 31 first. Only entry 32 shows the corrected value 6, so the
        ' update touched one row.
        Assert.Equal({"31:5", "32:6"}, lstQueue.Select(Function(q) q.ReferenceID & ":" & q.NewValue).ToArray())
        ' The logged time must come back unchanged after the round trip.
        Assert.Equal(#2026-05-04 10:30:00#, lstQueue(1).LogDateTime)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub EquipmentIsChangedWithItsPropertyValuesAndItsLastTestIsDescribed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The property set is a parameter row whose ID the equipment refers to.
        Dim lPropertySetID As Long = TestDatabase.AddParam(typConnection, "QA_PROPERTY_SET", "MIXER", 0)
        Dim typMixer As New cls_FML_Equipment With {.Code = "MX1", .Description = "Mixer", .Model = "M-400", .GeneralPropSetID = lPropertySetID}
        ' Property lines added to _Properties before the insert are saved with the equipment.
        typMixer._Properties.Lines.Add(New cls_FML_EquipPropertyLine With {.MasterPropertyID = 5, .LineNo = 1, .ValueText = "400 L", .ValueNumber = 400})
        Assert.True(clsEquipment.InsertEquipment(typMixer, typConnection))
        ' With no answers stored for this equipment, the description is the fixed text "(no
        ' previous tests)".
        Assert.Equal("(no previous tests)", clsEquipment.GetLastTestDescription(0, 0, typMixer.ID, typConnection))

        ' The equipment screen reads the record with its property set, changes a value and adds one.
        Dim typRead As cls_FML_Equipment = clsEquipment.GetFML_Equipment(typMixer.ID, typConnection)
        ' The property set is read from the database by equipment ID and replaces the in-memory
        ' one before the edit.
        typRead._Properties = clsEquipProperty.GetFML_EquipProperty(" WHERE [EquipmentID] = " & typMixer.ID, typConnection)
        typRead._Properties.Lines.Add(New cls_FML_EquipPropertyLine With {.MasterPropertyID = 5, .LineNo = 1, .ValueText = "450 L", .ValueNumber = 450})
        typRead._Properties.Lines.Add(New cls_FML_EquipPropertyLine With {.MasterPropertyID = 6, .LineNo = 2, .ValueText = "3 phase"})
        typRead.Model = "M-450"
        Assert.True(clsEquipment.UpdateEquipment(typRead, typConnection))

        Assert.Equal("M-450", clsEquipment.GetFML_Equipment(typMixer.ID, typConnection).Model)
        ' One row here shows the update reused the equipment's property set rather than saving a
        ' second one.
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
        ' Every cycle this lambda builds starts ten days ago and has all seven weekdays valid, so
        ' every day of the cycle is a delivery day.
        Dim fnAllDays = Function(iWeeks As Integer) New cls_TMS_DelivCycleSetup With {.StartDate = Today.AddDays(-10), .NumCycleWeeks = iWeeks,
            .Monday_Valid = DBConnector.YesNoType.Yes, .Tuesday_Valid = DBConnector.YesNoType.Yes, .Wednesday_Valid = DBConnector.YesNoType.Yes, .Thursday_Valid = DBConnector.YesNoType.Yes,
            .Friday_valid = DBConnector.YesNoType.Yes, .Saturday_valid = DBConnector.YesNoType.Yes, .Sunday_valid = DBConnector.YesNoType.Yes}
        Assert.True(clsDelivCycleSetup.InsertTMS_DelivCycleSetup(fnAllDays(1), typConnection))
        Dim typCycle As cls_TMS_DelivCycleSetup = clsDelivCycleSetup.GetTMS_DelivCycleSetup("", typConnection)
        typCycle.NumCycleWeeks = 2
        Assert.True(clsDelivCycleSetup.UpdateTMS_DelivCycleSetup(typCycle, typConnection))
        ' The cycle is read again by its ID to prove the new week count was stored.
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
    Public Sub AScheduleListedOnADayOffNumbersTheNextDeliveryDayByItsPlaceInTheCycle()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Only today's weekday is marked No, so exactly one day of the seven-day cycle is not a
        ' delivery day.
        Dim fnValid = Function(eDay As DayOfWeek) If(eDay = Today.DayOfWeek, DBConnector.YesNoType.No, DBConnector.YesNoType.Yes)
        ' A one-week cycle that began three days ago and delivers on every weekday but today's.
        Dim typCycle As New cls_TMS_DelivCycleSetup With {.StartDate = Today.AddDays(-3), .NumCycleWeeks = 1,
            .Monday_Valid = fnValid(DayOfWeek.Monday), .Tuesday_Valid = fnValid(DayOfWeek.Tuesday), .Wednesday_Valid = fnValid(DayOfWeek.Wednesday),
            .Thursday_Valid = fnValid(DayOfWeek.Thursday), .Friday_valid = fnValid(DayOfWeek.Friday), .Saturday_valid = fnValid(DayOfWeek.Saturday), .Sunday_valid = fnValid(DayOfWeek.Sunday)}

        ' The cycle's first three days are its days 1 to 3, so tomorrow is day 4, and day 1 comes again in four days.
        Dim dtvSchedule As DataView = clsDelivCycleSetup.GetExampleSchedule(typCycle, typConnection)
        Assert.Equal(6, dtvSchedule.Count)
        Assert.Equal(Today.AddDays(1), CDate(dtvSchedule(0)("ExampleDate")))
        Assert.Equal({"04", "05", "06", "01", "02", "03"}, Enumerable.Range(0, 6).Select(Function(i) dtvSchedule(i)("SequenceNo").ToString).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASavedSelectionIsChangedAndGetsAnotherField()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typSelection As New cls_SelectionHeader With {.ProgramsReference = "frmDebtorListing", .Code = "NSW", .Description = "NSW customers"}
        typSelection.SelectionDetails.Add(New cls_SelectionDetail With {.ProgramsFieldName = "StateCode", .FieldDescription = "State", .SelectionType = "=", .Value1 = "NSW", .Active = 1})
        ' The detail is saved together with the header. The checks below read it back through the
        ' header.
        Assert.True(clsSelectionHeader.InsertSelectionHeader(typSelection, typConnection))

        ' With True the read brings the details along, and the edit below indexes into them.
        Dim typRead As cls_SelectionHeader = clsSelectionHeader.GetSelectionHeader(typSelection.ID, typConnection, True)
        typRead.Description = "NSW and ACT customers"
        typRead.SelectionDetails(0).SelectionType = "IN"
        typRead.SelectionDetails(0).Value2 = "ACT"
        typRead.SelectionDetails.Add(New cls_SelectionDetail With {.ProgramsFieldName = "Active", .FieldDescription = "Active", .SelectionType = "=", .Value1 = "1", .Active = 1})
        Assert.True(clsSelectionHeader.UpdateSelectionHeader(typRead, typConnection))

        Dim typAgain As cls_SelectionHeader = clsSelectionHeader.GetSelectionHeader(typSelection.ID, typConnection, True)
        Assert.Equal("NSW and ACT customers", typAgain.Description)
        ' Details are sorted by ID, so the original comes before the added one. The new detail has
        ' no Value2 set, which adds nothing after the final space, hence "Active = 1 ".
        Assert.Equal({"StateCode IN NSW ACT", "Active = 1 "}, typAgain.SelectionDetails.OrderBy(Function(d) d.ID).Select(Function(d) d.ProgramsFieldName & " " & d.SelectionType & " " & d.Value1 & " " & d.Value2).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADaysUnavailabilityIsChangedAndLookedUpByDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lHolidayID As Long = TestDatabase.AddParam(typConnection, "UNAVAILABLE_REASON", "HOLIDAY", 0)
        Dim lStocktakeID As Long = TestDatabase.AddParam(typConnection, "UNAVAILABLE_REASON", "STOCKTAKE", 0)
        ' One unavailable day is stored, for warehouse 3 only, with its reason taken from the
        ' parameter created above.
        Assert.True(clsUnavailableDates.Insert_UnavailableDates(New cls_UnavailableDates With {.WarehouseID = 3, .UnavailReasonID = lHolidayID, .DateDayUnavail = #1/26/2027#, .Active = 1, .TypeID = e_UnavailableDateType.FML}, typConnection))

        ' The lookup goes by the warehouse and date of the object it is given. The other fields of
        ' that object are left unset.
        Dim typDay As cls_UnavailableDates = clsUnavailableDates.GetUnavailableStatus_ByDate(New cls_UnavailableDates With {.WarehouseID = 3, .DateDayUnavail = #1/26/2027#}, typConnection, False)
        Assert.Equal(lHolidayID, typDay.UnavailReasonID)
        typDay.UnavailReasonID = lStocktakeID
        typDay.PercentDayUnavail = 50
        Assert.True(clsUnavailableDates.Update_UnavailableDates(typDay, typConnection))

        typDay = clsUnavailableDates.GetUnavailableStatus_ByDate(New cls_UnavailableDates With {.WarehouseID = 3, .DateDayUnavail = #1/26/2027#}, typConnection, False)
        Assert.Equal(lStocktakeID, typDay.UnavailReasonID)
        ' PercentDayUnavail is compared as a Double, hence 50.0.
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
        ' NTH and STH belong to debtor 5 and EST to debtor 6. All three are on run 9. DropSequence
        ' takes the list count before each add, giving 1, 2 and 3.
        For Each sCode In {"NTH", "STH", "EST"}
            Dim typParty As New cls_SenderReceiver With {.Code = sCode, .Name = sCode & " store", .DebtorID = If(sCode = "EST", 6, 5), .DeliveryRunID = 9, .DropSequence = lstIDs.Count + 1}
            typParty.Address = New cls_Address With {.Address = "1 " & sCode & " Street", .Suburb = "Maitland", .Postcode = "2320"}
            Assert.True(clsSenderReceiver.InsertSenderReceiver(typParty, typConnection))
            lstIDs.Add(typParty.ID)
        Next

        ' Two receivers and none marked as the default: no default. The only receiver of a debtor is its default.
        Assert.Equal(0L, clsSenderReceiver.GetDefaultSenderReceiverID(5, True, typConnection))
        Assert.Equal(lstIDs(2), clsSenderReceiver.GetDefaultSenderReceiverID(6, True, typConnection))
        ' The default flag is set by direct SQL. Add's Identity result is ignored for this UPDATE.
        Add(typConnection, "UPDATE [SenderReceiver] SET [DebtorDefault] = 1 WHERE [ID] = @p0", lstIDs(1))
        Assert.Equal(lstIDs(1), clsSenderReceiver.GetDefaultSenderReceiverID(5, True, typConnection))
        ' Another receiver made the default finds the one it replaces.
        Assert.Equal(lstIDs(1), clsSenderReceiver.GetDefaultSenderReceiverID(5, True, typConnection, lstIDs(0)))
        Dim lExistID As Long
        ' lExistID is passed ByRef and receives the ID of the receiver found. The code is checked
        ' per debtor, so STH exists for debtor 5 but not for debtor 6.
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
        ' The new drop numbers are taken from the view and applied for run 9.
        Assert.True(clsSenderReceiver.UpdateDropSequenceNumbers(9, dtbDrops.DefaultView, typConnection))
        Assert.Equal({3, 2, 1}, lstIDs.Select(Function(l) clsSenderReceiver.GetSenderReceiver(l, typConnection).DropSequence).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACycleCountIsChangedLosesAProductAndIsCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The count starts open (Active Yes), with lines for products 7 and 8.
        Dim typCount As New cls_WMS_CycleCountHeader With {.CountDate = #3/2/2026#, .WarehouseID = 2, .Active = DBConnector.YesNoType.Yes}
        typCount.CycleCountLines.Add(New cls_WMS_CycleCountLine With {.ProductID = 7})
        typCount.CycleCountLines.Add(New cls_WMS_CycleCountLine With {.ProductID = 8})
        Assert.True(clsCycleCountHeader.InsertWMS_CycleCountHeader(typCount, typConnection))

        ' Moved to another day, with a third product.
        Dim typRead As cls_WMS_CycleCountHeader = clsCycleCountHeader.GetWMS_CycleCountHeader(typCount.ID, typConnection)
        typRead.CountDate = #3/9/2026#
        ' Afterwards exactly 7, 8 and 9 are stored, so the update adds the new line without
        ' writing the existing ones twice.
        typRead.CycleCountLines.Add(New cls_WMS_CycleCountLine With {.ProductID = 9})
        Assert.True(clsCycleCountHeader.UpdateWMS_CycleCountHeader(typRead, typConnection))
        Assert.Equal(#3/9/2026#, clsCycleCountHeader.GetWMS_CycleCountHeader(typCount.ID, typConnection).CountDate)
        Dim sLines As String = "SELECT [ProductID] FROM [WMS_CycleCountLine] WHERE [CycleCountID] = @p0 ORDER BY [ProductID]"
        ' The lambda queries again on each call, so every check sees the lines as they are stored
        ' at that moment.
        Dim fnLines = Function() typConnection.dbcConnector.GetDataTable(sLines, New Hashtable From {{"@p0", typCount.ID}}).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray()
        Assert.Equal({7L, 8L, 9L}, fnLines())
        ' The line found by product points back to this count's header.
        Assert.Equal(typCount.ID, clsCycleCountLine.GetWMS_CycleCountLine(" WHERE [ProductID] = 9", typConnection).CycleCountID)

        ' One product taken off leaves the count open; cancelled, it has no lines and is closed.
        Assert.True(clsCycleCountHeader.RemoveProductLine(typCount.ID, 7, 0, typConnection))
        Assert.Equal({8L, 9L}, fnLines())
        Assert.Equal(DBConnector.YesNoType.Yes, clsCycleCountHeader.GetWMS_CycleCountHeader(typCount.ID, typConnection).Active)
        ' Cancelling deletes every remaining line and sets Active to No.
        Assert.True(clsCycleCountHeader.CancelCycleCount(typCount.ID, typConnection))
        Assert.Empty(fnLines())
        Assert.Equal(DBConnector.YesNoType.No, clsCycleCountHeader.GetWMS_CycleCountHeader(typCount.ID, typConnection).Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStandingJournalAndOneOfItsLinesAreChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The header must exist before the detail, because the detail is linked to it through
        ' JournalHeaderID.
        Assert.True(clsStandingJNLHeader.InsertFMS_StandingJNLHeader(New cls_FMS_StandingJNLHeader With {.StandingJNLCode = "RENT", .JournalDescription = "Monthly rent", .Amount = 1200, .Active = 1}, typConnection))
        Dim typHeader As cls_FMS_StandingJNLHeader = clsStandingJNLHeader.GetFMS_StandingJNLHeader(" WHERE [StandingJNLCode] = 'RENT'", typConnection)
        Assert.True(clsStandingJNLDetail.InsertFMS_StandingJNLDetail(New cls_FMS_StandingJNLDetail With {.JournalHeaderID = typHeader.ID, .JournalLineNo = 1, .GL_AccountID = 61, .Amount = 1200, .Description = "Rent"}, typConnection))
        Dim lLineID As Long = clsStandingJNLDetail.GetFMS_StandingJNLDetail(" WHERE [JournalHeaderID] = " & typHeader.ID, typConnection).ID

        typHeader.JournalDescription = "Monthly rent, new lease"
        typHeader.Amount = 1300
        ' The header and its line are updated by separate calls, and each is checked on its own
        ' below.
        Assert.True(clsStandingJNLHeader.UpdateFMS_StandingJNLHeader(typHeader, typConnection))
        Dim typLine As cls_FMS_StandingJNLDetail = clsStandingJNLDetail.GetFMS_StandingJNLDetail(lLineID, typConnection)
        typLine.Amount = 1300
        typLine.Description = "Rent, new lease"
        Assert.True(clsStandingJNLDetail.UpdateFMS_StandingJNLDetail(typLine, typConnection))

        Dim typRead As cls_FMS_StandingJNLHeader = clsStandingJNLHeader.GetFMS_StandingJNLHeader(typHeader.ID, typConnection)
        Assert.Equal("Monthly rent, new lease 1300", typRead.JournalDescription & " " & typRead.Amount)
        ' This returns an array: the one stored line for this ID here, and an empty array, not
        ' Nothing, when nothing matches.
        Dim typLines() As cls_FMS_StandingJNLDetail = clsStandingJNLDetail.GetStandingJNLDetail(lLineID, typConnection)
        Assert.Equal("Rent, new lease 1300 61", typLines.Single().Description & " " & typLines.Single().Amount & " " & typLines.Single().GL_AccountID)
        Assert.Empty(clsStandingJNLDetail.GetStandingJNLDetail(lLineID + 1, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
