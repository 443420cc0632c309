''' <summary>
''' The company's own settings on the stand-in database: company information, the folders where
''' documents are kept, the languages and the log of who saved a record.
''' </summary>
Public Class CompanyTests

    <Fact>
    Public Sub CompanyInfoIsSavedOnceWithItsAddressesAndReadBack()
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        ' GSTTypeID comes from the GST_PAYMENT_METHOD row whose NumField1 is 1. Read back, that
        ' row maps to eGSTPaymentMethod.Cash, and the row with 2 maps to Accrual.
        Dim lCashID As Long = clsParamVar.GetID(typConnection, "GST_PAYMENT_METHOD", 1, ManageParameters.ReturnTypes.NumField1)
        Dim typInfo As New cls_CompanyInfo With {.Name = "Acme Logistics Pty Ltd", .TradingName = "Acme", .ABN = "12 345 678 901",
                                                 .TelephoneNo = "02 9999 0000", .EmailAddress = "office@acme.test", .GSTTypeID = lCashID}
        ' The postal and operation addresses are saved with the company and come back as separate
        ' cls_Address objects.
        typInfo.PostalAddress = New cls_Address With {.Address = "PO Box 7", .Suburb = "Parramatta", .Postcode = "2150"}
        typInfo.OperationAddress = New cls_Address With {.Address = "5 Dock Road", .Suburb = "Botany", .Postcode = "2019"}

        Assert.True(clsCompanyInfo.SaveCompanyInfo(typInfo, typConnection))
        ' Only the trading name changes between the two saves.
        typInfo.TradingName = "Acme Freight"
        Assert.True(clsCompanyInfo.SaveCompanyInfo(typInfo, typConnection))
        Dim typRead As cls_CompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

        ' The second save updates the one row.
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [CompanyInfo]").Tables(0).Rows.Count)
        Assert.Equal("Acme Freight", typRead.TradingName)
        Assert.Equal("12 345 678 901", typRead.ABN)
        Assert.Equal("Parramatta", typRead.PostalAddress.Suburb)
        Assert.Equal("Botany", typRead.OperationAddress.Suburb)
        ' GetCompanyGstPaymentMethod turns the stored GSTTypeID back into the enum through that
        ' Param row's NumField1.
        Assert.Equal(eGSTPaymentMethod.Cash, clsCompanyInfo.GetCompanyGstPaymentMethod(typConnection))
        ' Saved again on accruals, the company pays GST on accruals from then on.
        typInfo.GSTTypeID = clsParamVar.GetID(typConnection, "GST_PAYMENT_METHOD", 2, ManageParameters.ReturnTypes.NumField1)
        Assert.True(clsCompanyInfo.SaveCompanyInfo(typInfo, typConnection))
        Assert.Equal(eGSTPaymentMethod.Accrual, clsCompanyInfo.GetCompanyGstPaymentMethod(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DirectoryPathIsSavedOncePerTypeAndEndsWithASeparator()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The directory type row is found by its Code, EMAIL_TEMPLATE; its ID ties the saved path
        ' to eDirectoryType.EmailTemplate.
        Dim lTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "EMAIL_TEMPLATE").ID

        ' With nothing saved for a type, the path is an empty string.
        Assert.Equal("", clsDirectoryConfig.GetDirectoryPath(eDirectoryType.EmailTemplate, typConnection))
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lTypeID, .DirectoryPath = " C:\Templates "}, typConnection))
        ' A second save for the same type replaces the first, leaving one DirectoryConfig row with
        ' the new path.
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lTypeID, .DirectoryPath = "D:\Mail\Templates"}, typConnection))

        ' A separator is added on reading: "D:\Mail\Templates" comes back as "D:\Mail\Templates\".
        Assert.Equal("D:\Mail\Templates\", clsDirectoryConfig.GetDirectoryPath(eDirectoryType.EmailTemplate, typConnection))
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [DirectoryConfig]").Tables(0).Rows.Count)
        ' Paths are kept per type, so the document template type still reads empty.
        Assert.Equal("", clsDirectoryConfig.GetDirectoryPath(eDirectoryType.DocumentTemplate, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LanguagesLoadWithTheirFormats()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector
        ' Arabic is added with RTL set. The language with ID 1, which the Format rows below also
        ' use, is English.
        Assert.True(dbc.ExecSQL("INSERT INTO [Language] ([Code], [Description], [CultureInfoName], [RTL]) VALUES ('AR', 'Arabic', 'ar-SA', 1)"))
        Dim lArabicID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [FormatType] ([Name]) VALUES ('Money')"))
        Dim lFormatTypeID As Long = dbc.Identity
        ' One Money format per language is inserted by a single multi-row VALUES statement:
        ' "#,##0.00" for ID 1 and "0.00" for Arabic.
        Assert.True(dbc.ExecSQL("INSERT INTO [Format] ([FormatTypeID], [LanguageID], [FormatString]) VALUES (@Type, 1, '#,##0.00'), (@Type, @Arabic, '0.00')",
                                New Hashtable From {{"@Type", lFormatTypeID}, {"@Arabic", lArabicID}}))
        Dim lLang() As clsLanguage.TB_Language = Nothing

        ' The array is filled through its ByRef argument, and the result is a TrueFalseErrorType
        ' rather than a Boolean.
        Assert.Equal(DBConnector.TrueFalseErrorType.True, clsLanguage.LoadSystemlanguages(lLang, typConnection))

        ' Listed by description, from slot 1.
        Assert.Equal({"Arabic", "English"}, lLang.Skip(1).Select(Function(x) x.Description).ToArray())
        ' Sorted by description, Arabic lands in slot 1 and English in slot 2, so the RTL flags
        ' follow that order.
        Assert.True(lLang(1).RTL)
        Assert.False(lLang(2).RTL)
        ' Formats is keyed by the format type name in upper case, so "Money" becomes "MONEY".
        Assert.Equal("0.00", lLang(1).Formats("MONEY"))
        Assert.Equal("#,##0.00", lLang(2).Formats("MONEY"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UserUpdatesAreStampedAndTheNewestIsFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        Dim lUserID As Long = typConnection.dbcConnector.Identity
        ' The log is bound to one reference type; every stamp and query below is for record 42 or
        ' 43 of that type.
        Dim objLog As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QC_IntervalHeader, typConnection)

        ' Each stamp takes the update type, the record ID, 0, the user ID and a time. Stamps at
        ' three rising times give a known newest entry.
        Assert.True(objLog.StampUserUpdate(eUserUpdateType.Created, 42, 0, lUserID, #2026-03-01 08:00#))
        Assert.True(objLog.StampUserUpdate(eUserUpdateType.UpdateSaved, 42, 0, lUserID, #2026-03-02 09:00#))
        Assert.True(objLog.StampUserUpdate(eUserUpdateType.UpdateSaved, 42, 0, lUserID, #2026-03-03 10:00#))
        ' Undefined is refused with False, and the time argument can be left out.
        Assert.False(objLog.StampUserUpdate(eUserUpdateType.Undefined, 42, 0, lUserID))

        ' Of the two UpdateSaved stamps, the one with the latest time is returned.
        Dim typRecent As cls_UserUpdateLog = objLog.GetRecentLogEntry(42, eUserUpdateType.UpdateSaved)
        Dim dvHistory As DataView = objLog.LoadUpdateLogDataview(42, Nothing, 0)

        Assert.Equal(#2026-03-03 10:00#, typRecent.UpdateDate)
        ' _Name is the user's name from the User row, not the username ANNA.
        Assert.Equal("Anna Lee", typRecent._Name)
        ' Newest first.
        Assert.Equal({"SAVED", "SAVED", "CREATED"}, dvHistory.Cast(Of DataRowView).Select(Function(r) r("UserUpdateTypeCode").ToString).ToArray())
        ' A record with no entries gives an object with ID 0, not Nothing.
        Assert.Equal(0L, objLog.GetRecentLogEntry(43, eUserUpdateType.UpdateSaved).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ChildCompanyIsRegisteredInItsOwnDatabaseAndItsLocationMarked()
        ' The parent's connection leaves the port empty (the server's default), which the child's database keeps as 0.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' This location is given to the child below, and the insert is expected to mark it.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_Location] ([Code], [Description]) VALUES ('BNE', 'Brisbane')"))
        Dim lLocationID As Long = typConnection.dbcConnector.Identity
        ' The child company's own database, on this machine.
        Dim sChildDatabase As String = TestDatabase.CreateDatabase()
        Dim sPassword As String = "secret"
        Dim objCrypto As New CommonLibrary.Encryption("CommonLibrary.Encryption")
        objCrypto.Encrypt(sPassword)
        Dim typChild As New cls_CompanyChild With {.CompanyCode = "BNE", .IPAddress = "localhost", .DatabaseName = sChildDatabase, .UserName = "sa",
                                                  .Password = sPassword, .GLLocationID = lLocationID, .EmailAddress = "bne@acme.test"}

        ' The one insert writes in both databases: the CompanyChild row in the parent, a
        ' CompanyParent row in the child's database, and the IsChildLocation mark on the parent's
        ' location.
        Assert.True(clsCompanyChild.InsertCompanyChild(typChild, typConnection))

        Dim typRead As cls_CompanyChild = clsCompanyChild.GetCompanyChild(typChild.ID, typConnection)
        Assert.Equal("BNE", typRead.CompanyCode)
        Assert.True(clsCompanyChild.HasChildren(typConnection))
        Assert.Equal(1, CInt(typConnection.dbcConnector.GetDataSet("SELECT [IsChildLocation] FROM [FMS_GL_Location] WHERE [ID] = @ID", New Hashtable From {{"@ID", lLocationID}}).Tables(0).Rows(0)(0)))
        ' The child's database names this company as its parent.
        Dim typChildConnection As clsConnectionVars = TestDatabase.Connect(sChildDatabase)
        Dim typParent As cls_CompanyParent = clsCompanyParent.GetCompanyParent(typChildConnection)
        Assert.Equal("BNE", typParent.CompanyCode)
        ' The parent row in the child database records the parent's database name, taken here from
        ' the SQLServer connector.
        Assert.Equal(CType(typConnection.dbcConnector, DBConnector.SQLServer).DatabaseName, typParent.DatabaseName)
        Assert.Equal(0, typParent.PortNumber)
        ' Both histories are joined, so an error on either connection fails the test.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory() & typChildConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AChildDatabaseThatHasAParentAlreadyIsRefused()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sChildDatabase As String = TestDatabase.CreateDatabase()
        Dim typChildConnection As clsConnectionVars = TestDatabase.Connect(sChildDatabase)
        ' The child database is given a parent row before the insert is tried.
        Assert.True(typChildConnection.dbcConnector.ExecSQL("INSERT INTO [CompanyParent] ([CompanyCode]) VALUES ('OTHER')"))
        Dim sPassword As String = "secret"
        Dim objCrypto As New CommonLibrary.Encryption("CommonLibrary.Encryption")
        objCrypto.Encrypt(sPassword)
        Dim typChild As New cls_CompanyChild With {.CompanyCode = "BNE", .IPAddress = "localhost", .DatabaseName = sChildDatabase, .UserName = "sa", .Password = sPassword}

        ' The child's own database already names a parent, so the link is refused and nothing is added there.
        Assert.False(clsCompanyChild.InsertCompanyChild(typChild, typConnection))
        ' There is still one CompanyParent row, and it still names OTHER.
        Assert.Equal(1, typChildConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [CompanyParent]").Rows.Count)
        Assert.Equal("OTHER", clsCompanyParent.GetCompanyParent(typChildConnection).CompanyCode)
        ' The refusal is reported on the parent's connection.
        Assert.NotEqual("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AChildsCostCentreIsMappedToTheParentsAndNoLongerAwaitsApproval()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sChildDatabase As String = TestDatabase.CreateDatabase()
        Dim typChildConnection As clsConnectionVars = TestDatabase.Connect(sChildDatabase)
        Dim sPassword As String = "secret"
        Dim objCrypto As New CommonLibrary.Encryption("CommonLibrary.Encryption")
        objCrypto.Encrypt(sPassword)
        ' ID 1 is set directly, without InsertCompanyChild, to match the CompanyChildID of the
        ' mapping below.
        Dim typChild As New cls_CompanyChild With {.ID = 1, .CompanyCode = "BNE", .IPAddress = "localhost", .DatabaseName = sChildDatabase, .UserName = "sa", .Password = sPassword}
        ' The child's cost centre starts out requiring approval.
        Assert.True(typChildConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_CostCentre] ([Code], [Description], [RequiresApproval]) VALUES ('BNE-SALES', 'Sales', 1)"))
        Dim lChildCostCentreID As Long = typChildConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_CostCentre] ([Code], [Description]) VALUES ('SALES', 'Group sales')"))
        Dim lCostCentreID As Long = typConnection.dbcConnector.Identity

        ' The child sends its cost centre to the parent's database, twice (the second time renamed).
        Dim typFromChild As New cls_ChildCostCentreMapping With {.CompanyChildID = 1, .ChildCostCentreID = lChildCostCentreID, .ChildCostCentreCode = "BNE-SALES", .ChildCostCentreDesc = "Sales"}
        ' The call takes the parent's connector and the child's connection, and the mapping row
        ' lands in the parent's database.
        Assert.True(clsChildCostCentreMapping.SaveChildCostCentreMappingFromChild(typFromChild, typConnection.dbcConnector, typChildConnection))
        typFromChild.ChildCostCentreDesc = "Brisbane sales"
        ' The second send, with a new description, updates the same mapping; one row remains and
        ' it carries the new description.
        Assert.True(clsChildCostCentreMapping.SaveChildCostCentreMappingFromChild(typFromChild, typConnection.dbcConnector, typChildConnection))

        ' The parent maps it to its own cost centre.
        Dim typMapping As cls_ChildCostCentreMapping = clsChildCostCentreMapping.GetChildCostCentreMapping(" WHERE [CompanyChildID] = 1", typConnection)
        Assert.Equal("Brisbane sales", typMapping.ChildCostCentreDesc)
        typMapping.CostCentreID = lCostCentreID
        ' Saving the parent's mapping also writes to the child's database and clears
        ' RequiresApproval on the child's cost centre.
        Assert.True(clsChildCostCentreMapping.SaveChildCostCentreMapping(typChild, New List(Of cls_ChildCostCentreMapping) From {typMapping}, typConnection))

        Assert.Equal(lCostCentreID, clsChildCostCentreMapping.GetChildCostCentreMapping(" WHERE [CompanyChildID] = 1", typConnection).CostCentreID)
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [ChildCostCentreMapping]").Rows.Count)
        Assert.Equal(0, CInt(typChildConnection.dbcConnector.GetDataSet("SELECT [RequiresApproval] FROM [FMS_GL_CostCentre] WHERE [ID] = @ID", New Hashtable From {{"@ID", lChildCostCentreID}}).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory() & typChildConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
