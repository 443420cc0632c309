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

End Class
