''' <summary>
''' The shared classes: employees, code lists, client and system preferences, time card
''' details, driver questions, numbers in words, ... each run from its public calls on the stand-in.
''' </summary>
Public Class SharedClassJobsTests

    ''' <summary>
    ''' Runs one SQL statement for a test's setup and returns the connector's Identity afterwards,
    ''' which the tests use as the ID of the row just inserted. A failed ExecSQL fails the test at
    ''' once, so a bad setup row never reaches the calls under test.
    ''' </summary>
    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        ' Values are bound by position, so the first value is @p0, the second @p1 and so on. SQL
        ' that names @p0 twice reuses the first value, as the employee-type insert does for Code
        ' and Description.
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        ' The failure message is built whether or not the call fails, so the ?. keeps a Nothing
        ' error object from throwing while that message is formed.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub AnEmployeeIsSavedWithAddressAndContactsAndRenamedInASecondLanguage()
        ' This test and the sender/receiver test, both of which save an address, use
        ' TransportTests.ConnectWithoutGeocoding instead of TestDatabase.Connect.
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        ' SalesmanID 7 and MaxDiscount 12.5 are checked after the read-back below, so a change
        ' here needs the same change in those asserts.
        Dim typEmployee As New cls_Employee With {.EmployeeNo = "E100", .Name = "Jo Smith", .SalesmanID = 7, .CardNumber = "C-1", .MaxDiscount = 12.5}
        typEmployee.EmployeeAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
        typEmployee.TelephoneNumbers = {New cls_Telephone With {.TelephoneNo = "02 9999 0000", .IsDefault = 1}}
        typEmployee.EmailAddresses = {New cls_Email With {.EmailAddress = "jo@example.com", .IsDefault = 1}}

        ' InsertEmployee is expected to write the new row's ID back into typEmployee, because
        ' every later call looks the employee up by typEmployee.ID.
        Assert.True(clsEmployee.InsertEmployee(typEmployee, typConnection))
        ' The second argument is an ID to leave out of the check: with 0 the new row counts as a
        ' clash, and with the row's own ID nothing else uses the number.
        Assert.True(clsEmployee.IsExist_Employee("E100", 0, typConnection))
        Assert.False(clsEmployee.IsExist_Employee("E100", typEmployee.ID, typConnection))
        ' The Single() calls below also check that exactly one telephone and one email were saved
        ' with the employee and read back with it.
        Dim typRead As cls_Employee = clsEmployee.GetEmployee(typEmployee.ID, typConnection)
        Assert.Equal("Jo Smith", typRead.Name)
        Assert.Equal(12.5, typRead.MaxDiscount)
        Assert.Equal("Springfield", typRead.EmployeeAddress.Suburb)
        Assert.Equal("02 9999 0000", typRead.TelephoneNumbers.Single().TelephoneNo)
        Assert.Equal("jo@example.com", typRead.EmailAddresses.Single().EmailAddress)
        ' 7L matches the Long that GetSalesmanID returns, so both values passed to Assert.Equal
        ' are of one type.
        Assert.Equal(7L, clsEmployee.GetSalesmanID(typEmployee.ID, typConnection))

        ' The system works in several languages.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('SYS_PREFERENCES', 'LANGCOMBO', 'Languages', 1)")
        ' Reset comes after the insert, so the cached SYS_PREFERENCES values include the LANGCOMBO
        ' row before the language is switched below.
        clsParamVar.Reset(typConnection, "SYS_PREFERENCES")
        ' Renamed while working in a second language: the base name stays, the second language reads the new one.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        typRead.Name = "Johanna Schmidt"
        ' The update runs in edit mode while language 2 is current, which is what sends the new
        ' name to the language row instead of the base row.
        Assert.True(clsEmployee.UpdateEmployee(typRead, ICS_Enums.enumFormOpeningMode.FormMode_EDIT, typConnection))
        Assert.Equal("Johanna Schmidt", clsEmployee.GetEmployee(typEmployee.ID, typConnection).Name)
        ' A language row now exists for this employee and language 2, and it holds the name read
        ' back just above.
        Assert.True(clsEmployee_ML.IsExist_Employee_ML(typRead.ID, 2, typConnection))
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        ' Back in language 1 the original name is read, which shows the update left the base row
        ' alone.
        Assert.Equal("Jo Smith", clsEmployee.GetEmployee(typEmployee.ID, typConnection).Name)
        ' Each test ends by checking that the handler logged no messages, so an error that is
        ' reported instead of thrown still fails the test.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnEmployeeTypeListIsLoadedAndSearched()
        ' The other tests build their connection with TestDatabase.Connect, and every row they
        ' need is added inside the test itself.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both codes go under ParamID 5, which is the list SetValues loads below, and SALES is
        ' inserted before DRIVER.
        For Each sCode In {"SALES", "DRIVER"}
            Add(typConnection, "INSERT INTO [Employee_Types] ([Code], [Description], [ParamID]) VALUES (@p0, @p0, 5)", sCode)
        Next
        Dim lstCodes As New cls_CodeList
        ' SetValues takes a clsDataConnection instead of the connection variables, so one is built
        ' that shares the same connector and handler and sees the rows just inserted.
        Dim dbcData As New DBConnector.clsDataConnection With {.dbcConnector = typConnection.dbcConnector, .chlHandler = typConnection.chlHandler}

        lstCodes.SetValues(dbcData, 5)
        ' The rows were inserted as SALES then DRIVER, but the list is expected to come back
        ' ordered by code.
        Assert.Equal({"DRIVER", "SALES"}, lstCodes.lstCode.Select(Function(c) c.Code).ToArray)
        Dim typDriver As cls_Code = lstCodes.Get_CodeForCode("DRIVER")
        ' Assert.Same shows that lookup by ID and by Get_Item return the very object held in
        ' lstCode, not a copy of it.
        Assert.Same(typDriver, lstCodes.Get_CodeForID(typDriver.ID))
        Assert.Same(typDriver, lstCodes.Get_Item("DRIVER"))
        ' A code clashes with another entry, never with itself.
        Assert.True(lstCodes.SearchDuplicate("DRIVER", 0))
        ' SearchDuplicate(code, excludedID) follows the same rule as IsExist: passing the entry's
        ' own ID stops it from counting as a duplicate of itself.
        Assert.False(lstCodes.SearchDuplicate("DRIVER", typDriver.ID))
        ' A list with no entries holds one placeholder.
        lstCodes.SetValues(dbcData, 6)
        ' No rows exist for ParamID 6, so this reload replaces the two earlier entries entirely,
        ' and the one entry left is expected to carry ID 1.
        Assert.Equal(1L, lstCodes.lstCode.Single().ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AClientPreferenceIsSavedReadAndItsDefaultLookedUp()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The group row's ID links the field row below to its group through NumField1.
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "DELIVERY", 0)
        ' The field row is written with Active = 1 and NumField1 set to the group ID, so it
        ' belongs to the DELIVERY group.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Active]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'EXCLUDE_WEEKENDS', 'Exclude weekends', @p0, 1)", lGroupID)
        ' The Yes and No IDs are read from clsYesNoVar and not written as fixed numbers, so the
        ' test matches whatever IDs this database holds.
        Dim lYesID As Long = clsYesNoVar.Yes(typConnection)
        Dim lNoID As Long = clsYesNoVar.No(typConnection)
        ' DefaultID holds the Yes row's ID and DefaultCode holds its code, and both are saved with
        ' the preference.
        Dim typPreference As New cls_ClientPreferences With {.GroupNameID = lGroupID, .FieldName = "EXCLUDE_WEEKENDS", .DefaultID = lYesID, .DefaultCode = "Y"}

        Assert.True(clsClientPreferences.InsertClientPreferences(typPreference, typConnection))
        ' One overload takes a raw WHERE clause and another, used below, takes the row's ID.
        Dim typRead As cls_ClientPreferences = clsClientPreferences.GetClientPreferences(" WHERE [FieldName] = 'EXCLUDE_WEEKENDS'", typConnection)
        Assert.Equal(lYesID, typRead.DefaultID)
        ' The data view is filtered by group, so it holds only this preference, and its ID column
        ' must match the row just read.
        Assert.Equal(typRead.ID, clsClientPreferences.GetClientPreferencesDataview(typConnection, lGroupID).Cast(Of DataRowView).Single()("ID"))
        ' Looked up by field name, the default comes back as the stored ID, the Yes ID at this
        ' point.
        Assert.Equal(lYesID, clsClientPreferences.GetClientPrefDefaultID("EXCLUDE_WEEKENDS", typConnection))
        ' GetClientPrefYesNo turns the stored default ID into a YesNoType, so here the Yes ID
        ' gives YesNoType.Yes.
        Assert.Equal(DBConnector.YesNoType.Yes, clsClientPreferences.GetClientPrefYesNo("EXCLUDE_WEEKENDS", typConnection))

        typRead.DefaultID = lNoID
        Assert.True(clsClientPreferences.UpdateClientPreferences(typRead, typConnection))
        Assert.Equal(lNoID, clsClientPreferences.GetClientPreferences(typRead.ID, typConnection).DefaultID)
        ' The stored No wins over the Yes default that the caller passes in, because that default
        ' is used only when the preference has no value.
        Assert.Equal(DBConnector.YesNoType.No, clsClientPreferences.GetClientPrefYesNo("EXCLUDE_WEEKENDS", typConnection, DBConnector.YesNoType.Yes))
        ' A preference nobody set gives the caller's default.
        Assert.Equal(DBConnector.YesNoType.Yes, clsClientPreferences.GetClientPrefYesNo("NOT_SET", typConnection, DBConnector.YesNoType.Yes))
        ' With no row for the field name the default ID is 0, written as 0L to match the Long
        ' return.
        Assert.Equal(0L, clsClientPreferences.GetClientPrefDefaultID("NOT_SET", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ATimeCardsDetailsAreSavedListedChangedAndRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both details belong to time card 4 and last four hours each, so 08:00 ends at 12:00 and
        ' 13:00 ends at 17:00.
        For Each dteStart In {#2026-03-02 08:00#, #2026-03-02 13:00#}
            Assert.True(clsTimeCardDetail.InsertMFG_TimeCardDetail(New cls_MFG_TimeCardDetail With {.TimeCardID = 4, .StartDateTime = dteStart, .EndDateTime = dteStart.AddHours(4), .EnteredByID = 2, .EnteredDate = Now}, typConnection))
        Next

        ' The WHERE string may carry an ORDER BY, which is what fixes the order that the indexes
        ' below rely on.
        Dim lstDetails As List(Of cls_MFG_TimeCardDetail) = clsTimeCardDetail.GetMFG_TimeCardDetails(" WHERE [TimeCardID] = 4 ORDER BY [StartDateTime]", typConnection)
        Assert.Equal({#2026-03-02 12:00#, #2026-03-02 17:00#}, lstDetails.Select(Function(d) d.EndDateTime).ToArray)
        lstDetails(1).EndDateTime = #2026-03-02 16:30#
        ' Only the end time of the second detail is changed, and the read by ID below checks that
        ' the new value was stored.
        Assert.True(clsTimeCardDetail.UpdateMFG_TimeCardDetail(lstDetails(1), typConnection))
        Assert.Equal(#2026-03-02 16:30#, clsTimeCardDetail.GetMFG_TimeCardDetail(lstDetails(1).ID, typConnection).EndDateTime)
        ' The second argument is False here, and afterwards only the row deleted is gone from the
        ' card.
        Assert.True(clsTimeCardDetail.DeleteMFG_TimeCardDetail(lstDetails(0), False, typConnection))
        ' Single() fails if the delete removed both rows or neither, and the ID shows that the
        ' surviving row is the second one.
        Assert.Equal(lstDetails(1).ID, clsTimeCardDetail.GetMFG_TimeCardDetails(" WHERE [TimeCardID] = 4", typConnection).Single().ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADriverQuestionIsSavedFoundByCodeAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AnswerRequiredFlag is a YesNoType and not a Boolean, which matches how other yes/no
        ' columns are passed in these classes.
        Assert.True(clsQuestion.InsertTMS_Question(New cls_TMS_Question With {.Code = "TYRES", .Question = "Tyres checked?", .ExpectedAnswer = "Y", .AnswerRequiredFlag = DBConnector.YesNoType.Yes}, typConnection))

        Dim typRead As cls_TMS_Question = clsQuestion.GetTMS_Question(" WHERE [Code] = 'TYRES'", typConnection)
        Assert.Equal("Tyres checked?", typRead.Question)
        Assert.True(clsQuestion.IsExist_TMS_Question("TYRES", 0, typConnection))
        ' Leaving out the question's own ID means no other question uses TYRES, so no clash is
        ' reported.
        Assert.False(clsQuestion.IsExist_TMS_Question("TYRES", typRead.ID, typConnection))
        ' lID starts at 0 and is expected to come back set to the matching row's ID, and sCode
        ' supplies the text to search for.
        Dim lID As Long, sCode As String = "TYRES", sDescription As String = ""
        ' The search is made on the Code field, and this lookup is given the handler instead of
        ' the connection variables.
        Assert.True(New clsQuestion().GetDetails(lID, sCode, sDescription, "", "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal(typRead.ID, lID)
        ' Only IncorrectPrompt changes, so the read-back checks that this one field is stored by
        ' the update.
        typRead.IncorrectPrompt = "Check the tyres first"
        Assert.True(clsQuestion.UpdateTMS_Question(typRead, typConnection))
        Assert.Equal("Check the tyres first", clsQuestion.GetTMS_Question(typRead.ID, typConnection).IncorrectPrompt)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAmountIsWrittenInWords()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' 1234.05 splits into 1234 dollars and 5 cents: the thousands group is read as One
        ' Thousand, a comma follows it, and "and" joins Two Hundred to Thirty Four.
        Assert.Equal("One Thousand, Two Hundred and Thirty Four Dollars and Five Cents", clsNumberInWords.Words_Money(1234.05D, typConnection, True))
        ' 2,000,013 has an empty thousands group, which is left out, so Two Million is joined
        ' straight to Thirteen with "and".
        Assert.Equal("Two Million and Thirteen", clsNumberInWords.Words_Integer(2000013, typConnection))
        ' Without the third argument a single dollar is written in the singular, and zero cents
        ' are still spelled out.
        Assert.Equal("One Dollar and Zero Cents", clsNumberInWords.Words_Money(1D, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStoredImageIsSavedFoundByNameReplacedAndRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The three-byte content is compared byte for byte after the read, not checked as a real
        ' picture.
        Dim typImage As New cls_Images With {.Name = "PDF_ICON", .ImageContent = {1, 2, 3}, .Width = 16, .Height = 16, .Filename = "pdf.png", .EnteredByID = 2}

        Assert.True(clsImages.InsertImages(typImage, typConnection))
        Dim typRead As cls_Images = clsImages.GetImages(" WHERE [Name] = 'PDF_ICON'", typConnection)
        ' Assert.Equal compares the two byte arrays element by element.
        Assert.Equal(New Byte() {1, 2, 3}, typRead.ImageContent)
        Assert.True(clsImages.IsExist_Images("PDF_ICON", 0, typConnection))
        ' Leaving out the image's own ID means no other image uses the name, so no clash is
        ' reported.
        Assert.False(clsImages.IsExist_Images("PDF_ICON", typRead.ID, typConnection))
        typRead.ImageContent = {4, 5}
        typRead.Width = 32
        Assert.True(clsImages.UpdateImages(typRead, typConnection))
        ' The shorter two-byte content comes back exactly, so the update replaces the stored bytes
        ' and leaves none of the old three behind.
        Assert.Equal(New Byte() {4, 5}, clsImages.GetImages(typRead.ID, typConnection).ImageContent)
        Assert.True(clsImages.DeleteImage(typRead.ID, typConnection))
        ' A deleted ID still returns an object, with ID 0, instead of Nothing, which is why .ID
        ' can be read without a null check.
        Assert.Equal(0L, clsImages.GetImages(typRead.ID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnImageIsScaledToItsDocumentFrameAndCombined()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim imgSquare As New Drawing.Bitmap(100, 100)

        ' With no size set for its document type, an image is kept in the default frame (1280 x 1024) as JPEG.
        Dim imgStored As Drawing.Image = clsImages.BytesToImage(clsImages.ImageToBytes(imgSquare, eImageDocType.ProductSalesGroup, typConnection), typConnection)
        ' The square scales by the smaller ratio, 1024/100 against 1280/100, which gives 1024 by
        ' 1024: its shape is kept and it lies inside the frame.
        Assert.Equal(New Drawing.Size(1024, 1024), imgStored.Size)
        ' RawFormat is checked through its Guid, which names the encoding that the bytes actually
        ' hold.
        Assert.Equal(Drawing.Imaging.ImageFormat.Jpeg.Guid, imgStored.RawFormat.Guid)
        ' Fitted into a frame it keeps its shape, centred; two images side by side take both widths.
        Assert.Equal(New Drawing.Size(40, 20), clsImages.GetResizedImage(imgSquare, 20, 40, typConnection).Size)
        ' Side by side the widths add, 100 + 20 = 120, and the height is that of the taller image,
        ' 100.
        Assert.Equal(New Drawing.Size(120, 100), clsImages.CombineImages(imgSquare, New Drawing.Bitmap(20, 10), eCombineImageMethod.Horizontal, typConnection).Size)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProofOfDeliveryIsSavedWithItsImageAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim clsServer As New FileServerStandIn
        ' Setting ServerInterface sends every file that SavePOD stores to this object, whose
        ' SavedFiles list the asserts then read.
        typConnection.chlHandler.ServerInterface = clsServer
        ' The default row of POD_IMAGE_LOCATION names the folder, pods, that is used on the
        ' server.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('POD_IMAGE_LOCATION', 'DEFAULT', 'Default', 'pods')")
        ' The POD status ID is looked up by the enum value held in NumField1 and stored on the POD
        ' as its physical status.
        Dim lPodID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.POD, ManageParameters.ReturnTypes.NumField1)
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')")
        Dim typPOD As New cls_POD With {.ConsignmentID = lConsignmentID, .ConsignmentNo = "CN000001", .ActualDeliveryDate = #2026-03-02#, .ActualDeliveryTime = #2026-03-02 14:30#,
                                        .PhysicalStatusID = lPodID, .PODImageFilename = "signature.png", .PODImage = New Drawing.Bitmap(30, 10)}

        ' Here the empty path and False send the in-memory image. The PDF test below passes a file
        ' path and True instead.
        Assert.True(clsPOD.SavePOD(typPOD, "", False, typConnection))
        ' The signature is kept on the server under the consignment's name.
        Assert.Equal("POD_CN000001_1.png", Assert.Single(clsServer.SavedFiles).Filename)
        Dim typRead As cls_POD = clsPOD.GetPODDetail(lConsignmentID, typConnection)
        Assert.Equal(#2026-03-02 14:30#, typRead.ActualDeliveryTime)
        Assert.Equal(lPodID, typRead.PhysicalStatusID)
        ' Kept at the POD size, in its shape.
        Assert.Equal(3, typRead.PODImage.Width \ typRead.PODImage.Height)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASenderReceiversNameIsKeptPerLanguage()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typParty As New cls_SenderReceiver With {.Code = "BOLT", .Name = "Bolt Traders", .ContactPerson = "Jo"}
        typParty.Address = New cls_Address With {.Address = "9 High Street", .Suburb = "Maitland", .Postcode = "2320"}
        Assert.True(clsSenderReceiver.InsertSenderReceiver(typParty, typConnection))
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('SYS_PREFERENCES', 'LANGCOMBO', 'Languages', 1)")
        ' Reset makes the cached SYS_PREFERENCES values pick up the LANGCOMBO row that was just
        ' inserted.
        clsParamVar.Reset(typConnection, "SYS_PREFERENCES")

        ' Renamed twice in a second language: one row of that language, the base name kept.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        Dim typRead As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(typParty.ID, typConnection)
        typRead.Name = "Bolt Handel"
        ' Each update runs while language 2 is current, so the name goes to that language's row.
        Assert.True(clsSenderReceiver.UpdateSenderReceiver(typRead, typConnection))
        typRead.Name = "Bolt Handel GmbH"
        Assert.True(clsSenderReceiver.UpdateSenderReceiver(typRead, typConnection))
        Assert.True(clsSenderReceiver_ML.IsExist_SenderReceiver_ML(typParty.ID, 2, typConnection))
        Assert.Equal("Bolt Handel GmbH", clsSenderReceiver.GetSenderReceiver(typParty.ID, typConnection).Name)
        ' After two renames only one language row exists, so the second update changes the row
        ' that the first one added instead of adding another.
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [SenderReceiver_ML]").Rows.Count)
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        ' Back in language 1 the base name is read, so neither update touched the base row.
        Assert.Equal("Bolt Traders", clsSenderReceiver.GetSenderReceiver(typParty.ID, typConnection).Name)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APutAwaysProductLinesAreSavedWithItAndListed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Add returns each product's ID, which the lines use and the read-back checks.
        Dim lBoltID As Long = Add(typConnection, "INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('BOLT', 'Bolt')")
        Dim lNutID As Long = Add(typConnection, "INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('NUT', 'Nut')")
        Dim typPutAway As New cls_WMS_PutAway With {.WarehouseID = 1, .PutAwayDate = Today}
        ' Lines is a list on a new put-away object, so lines can be added before it is saved and
        ' are inserted along with it.
        typPutAway.Lines.Add(New cls_WMS_PutAwayLine With {.ProductID = lBoltID, .StockQty = 36})
        typPutAway.Lines.Add(New cls_WMS_PutAwayLine With {.ProductID = lNutID, .StockQty = 12, .PickedQty = 12})

        ' InsertWMS_PutAway is expected to set typPutAway.ID, which the line queries below use.
        Assert.True(clsPutAway.InsertWMS_PutAway(typPutAway, False, typConnection))
        ' The lines come back as a DataView that carries a ProductCode column from the product, in
        ' the order BOLT then NUT.
        Dim dtvLines As DataView = clsPutAwayLine.GetPutAwayLines(typPutAway.ID, typConnection)
        Assert.Equal({"BOLT", "NUT"}, dtvLines.Cast(Of DataRowView).Select(Function(r) r("ProductCode").ToString).ToArray)
        ' The third argument picks the row of the view, so 1 reads the second line, the NUT line
        ' with PickedQty 12.
        Assert.Equal(12D, clsPutAwayLine.Populate_WMS_PutAwayLine(dtvLines, typConnection, 1).PickedQty)
        ' Saved again with one line left, the put-away keeps that line alone.
        typPutAway.Lines.RemoveAt(0)
        ' Updating with one line left removes the stored BOLT line, which the view of a single row
        ' below confirms.
        Assert.True(clsPutAway.UpdateWMS_PutAway(typPutAway, False, typConnection))
        ' Called without a row number, Populate reads the first row of the view, which is now the
        ' NUT line.
        Assert.Equal(lNutID, clsPutAwayLine.Populate_WMS_PutAwayLine(clsPutAwayLine.GetPutAwayLines(typPutAway.ID, typConnection), typConnection).ProductID)
        Assert.Single(clsPutAwayLine.GetPutAwayLines(typPutAway.ID, typConnection).Cast(Of DataRowView))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The parameter classes keep their list in a Shared field, loaded once from the first database a process uses.</summary>
    Private Shared Sub ForgetLists(ParamArray typClasses() As Type)
        ' Each non-public Shared field of type DataView is cleared, so the class's next call loads
        ' its list again from this test's database. Public fields, fields of other types and
        ' fields declared on a base class are left as they are.
        For Each typClass As Type In typClasses
            For Each typField As Reflection.FieldInfo In typClass.GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Where(Function(f) f.FieldType Is GetType(DataView))
                typField.SetValue(Nothing, Nothing)
            Next
        Next
    End Sub

    <Fact>
    Public Sub TheCostIntervalAndTelephoneTypesAreFoundByNumberAndByID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' All three cached lists are cleared first, so the IDs below and the lookups agree with
        ' this database.
        ForgetLists(GetType(clsCostDisplayMethodVar), GetType(clsIntervalVar), GetType(clsTelephoneVar))
        Dim lLandedID As Long = clsParamVar.GetID(typConnection, "COST_DISPLAY_METHOD", EnumCostDiplayMethod.LastLandedCost, ManageParameters.ReturnTypes.NumField1)
        Dim lPurchaseID As Long = clsParamVar.GetID(typConnection, "COST_DISPLAY_METHOD", EnumCostDiplayMethod.LastPurchaseCost, ManageParameters.ReturnTypes.NumField1)
        Dim lWeekID As Long = clsParamVar.GetID(typConnection, "INTERVAL", EnumIntervalType.Week, ManageParameters.ReturnTypes.NumField1)
        ' The telephone types are matched on FlagField1, where the other two lists use NumField1.
        Dim lFaxID As Long = clsParamVar.GetID(typConnection, "TELEPHONE_TYPE", TelephoneType.Fax, ManageParameters.ReturnTypes.FlagField1)
        ' FlagField2 is set to 5 on the fax row, so reading that column below shows that GetValue
        ' returns whichever column the caller asks for.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [FlagField2] = 5 WHERE [ID] = @ID", New Hashtable From {{"@ID", lFaxID}}))

        ' With no column named, GetValue gives the row's ID as text.
        Assert.Equal(lPurchaseID.ToString, clsCostDisplayMethodVar.GetValue(EnumCostDiplayMethod.LastPurchaseCost, typConnection))
        Assert.Equal(EnumCostDiplayMethod.LastLandedCost, clsCostDisplayMethodVar.GetEnumValue(lLandedID, typConnection))
        Assert.Equal("WEEK", clsIntervalVar.GetValue(EnumIntervalType.Week, typConnection, ManageParameters.ReturnTypes.Code))
        Assert.Equal(EnumIntervalType.Week, clsIntervalVar.GetEnumValue(lWeekID, typConnection))
        Assert.Equal("5", clsTelephoneVar.GetValue(TelephoneType.Fax, typConnection, ManageParameters.ReturnTypes.FlagField2))
        Assert.Equal(TelephoneType.Fax, clsTelephoneVar.GetEnumValue(lFaxID, typConnection))
        ' An ID that is none of theirs gives the first member (0) or no value.
        Assert.Equal(CType(0, EnumIntervalType), clsIntervalVar.GetEnumValue(lFaxID, typConnection))
        Assert.Equal("", clsIntervalVar.GetValue(CType(0, EnumIntervalType), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SystemPreferencesAreReadAsTextNumberAndYesNo()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The cached preference list is cleared, so the two rows inserted below are read.
        ForgetLists(GetType(clsSystemPreferences))
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [NumField1]) VALUES ('SYS_PREFERENCES', 'CLIENT', 'Client', 'Acme Freight', 2.5)")
        ' The code stored is CN_Debtor_Notes, which is what
        ' clsSystemPreferencesCode.Consignment_Debtor_Notes must name for the YesNo read to find
        ' it.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SYS_PREFERENCES', 'CN_Debtor_Notes', 'Debtor notes', 1)")

        Assert.Equal("Acme Freight", clsSystemPreferences.GetSystemPreferences(clsSystemPreferencesCode.CLIENT, ManageParameters.ReturnTypes.TextField1, typConnection))
        ' The same NumField1 value, 2.5, reads as the Decimal 2.5 here and as the Long 2 on the
        ' next line.
        Assert.Equal(2.5D, clsSystemPreferences.GetSystemPreferences_ReturnDecimal(clsSystemPreferencesCode.CLIENT, ManageParameters.ReturnTypes.NumField1, typConnection))
        Assert.Equal(2L, clsSystemPreferences.GetSystemPreferences_ReturnLong(clsSystemPreferencesCode.CLIENT, ManageParameters.ReturnTypes.NumField1, typConnection))
        ' A NumField1 of 1 reads as Yes.
        Assert.Equal(DBConnector.YesNoType.Yes, clsSystemPreferences.GetSystemPreferences_ReturnYesNo(clsSystemPreferencesCode.Consignment_Debtor_Notes, ManageParameters.ReturnTypes.NumField1, typConnection))
        ' A preference nobody set reads empty, 0 and No.
        Assert.Equal("", clsSystemPreferences.GetSystemPreferences_ReturnString(clsSystemPreferencesCode.LATEST_UPDATE_URL, ManageParameters.ReturnTypes.TextField1, typConnection))
        ' With no row for VALIDATE_DIMENSION the YesNo read gives No instead of failing.
        Assert.Equal(DBConnector.YesNoType.No, clsSystemPreferences.GetSystemPreferences_ReturnYesNo(clsSystemPreferencesCode.VALIDATE_DIMENSION, ManageParameters.ReturnTypes.NumField1, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnExportTypesFileNameAndFolderAreFoundAndAFileNameIsMadeFromItsMask()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' For INVOICE the Description column holds the folder, TextField1 holds the file-name
        ' mask, and FlagField1 = 1 turns on the save-as dialog.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [FlagField1]) VALUES ('EXPORT_FILE_INFO', 'INVOICE', 'exports', 'INV_<InvoiceNo>_<InvoiceDate,yyyyMMdd>.pdf', 1)")
        clsParamVar.Reset(typConnection, "EXPORT_MAILING_TYPE")

        Dim typInfo As cls_ExportFileInfo = clsExportFileInfo.GetExportFileInfo(EnumEmailAndExportType.Invoice, typConnection)
        ' The path is read from the Description column of the row, which is why exports comes back
        ' here.
        Assert.Equal("exports", typInfo.Path)
        Assert.True(typInfo.ShowSaveAsDialog)
        Dim dtbInvoice As New DataTable
        dtbInvoice.Columns.Add("InvoiceNo", GetType(String))
        dtbInvoice.Columns.Add("InvoiceDate", GetType(Date))
        dtbInvoice.Rows.Add("IN0042", #2026-03-02#)
        ' Each <Column> in the mask is replaced by that column of the row, and <Column,pattern>
        ' formats the value with the pattern, so the date becomes eight digits in year, month, day
        ' order.
        Assert.Equal("INV_IN0042_20260302.pdf", clsFormat.FormatFileName(typConnection, typInfo.Filename, dtbInvoice.Rows(0)))
        ' A type with no file set gives no file details.
        Assert.Equal("", clsExportFileInfo.GetExportFileInfo(EnumEmailAndExportType.Consignment_Created_Alert, typConnection).Path & "")
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AListingGetsSubtotalsPerGroupAndSubgroupAndAGrandTotal()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dtbListing As New DataTable
        ' The class reads and sets these six Integer columns for sorting, flags and colour, and
        ' every input row starts them at 0.
        For Each sColumn In {"Sort", "SubSubTotalSort", "IsSubTotal", "IsSubSubTotal", "IsGrandTotal", "ColourCode"}
            dtbListing.Columns.Add(sColumn, GetType(Integer))
        Next
        dtbListing.Columns.Add("Debtor", GetType(String))
        dtbListing.Columns.Add("Warehouse", GetType(String))
        dtbListing.Columns.Add("Amount", GetType(Decimal))
        ' The rows are added out of order, with BOLT first and ACME's W1 rows split up, so the
        ' output order comes from the grouping.
        For Each oRow In {({"BOLT", "W1", 7D}), ({"ACME", "W2", 5D}), ({"ACME", "W1", 10D}), ({"ACME", "W1", 3D})}
            dtbListing.Rows.Add(0, 0, 0, 0, 0, 0, oRow(0), oRow(1), oRow(2))
        Next
        Dim dtvListing As New DataView(dtbListing)
        ' Only Amount is totalled, with Debtor as the group column and Warehouse as the subgroup,
        ' and totals are placed below their rows.
        Dim clsSubtotals As New clsAddSubtotalsToDataView(New List(Of String) From {"Amount"}, clsAddSubtotalsToDataView.eSubTotalLocation.BelowRows, "Debtor", "Warehouse", "", typConnection)

        ' The total rows are added to the view's table, and the view itself is reordered into
        ' group order.
        clsSubtotals.AddSubTotalsToDataView(dtvListing)

        ' Each warehouse's total below its rows, each debtor's below its warehouses, the grand total last.
        Dim fnFlag = Function(r As DataRowView, sColumn As String) CInt(Val(r(sColumn).ToString))
        ' A debtor's subtotal has an empty Warehouse, and Trim removes the space that leaves,
        ' which gives labels such as ACME 18.
        Dim sTotals As String() = dtvListing.Cast(Of DataRowView).Where(Function(r) fnFlag(r, "IsSubTotal") + fnFlag(r, "IsSubSubTotal") + fnFlag(r, "IsGrandTotal") > 0).
            Select(Function(r) If(fnFlag(r, "IsGrandTotal") = 1, "Total", r("Debtor").ToString & " " & r("Warehouse").ToString).Trim & " " & CDec(r("Amount")).ToString("0")).ToArray
        ' ACME W1 is 10 + 3 = 13, W2 is 5, and ACME is 18. BOLT W1 and BOLT are both 7, and the
        ' grand total is 18 + 7 = 25.
        Assert.Equal({"ACME W1 13", "ACME W2 5", "ACME 18", "BOLT W1 7", "BOLT 7", "Total 25"}, sTotals)
        ' Four data rows, three warehouse subtotals, two debtor subtotals and one grand total make
        ' 10.
        Assert.Equal(10, dtvListing.Count)
        ' The last row, at index 9, is the grand total and carries the GrandTotal colour code.
        Assert.Equal(clsAddSubtotalsToDataView.enumRowName.GrandTotal, CType(CInt(dtvListing(9)("ColourCode")), clsAddSubtotalsToDataView.enumRowName))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AFileIsReadFromDiskAndSavedUnderAnotherName()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A GUID in the name keeps runs from colliding over the same temporary file.
        Dim sSource As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N") & ".txt")
        Dim sTarget As String = sSource & ".copy"
        File.WriteAllText(sSource, "manifest 42")
        Try
            Dim typFile As SystemPublicInterface.cls_FileStructure = clsFile.GetLocalFile(sSource, typConnection)
            ' Filename holds only the file's name, without the folder it was read from.
            Assert.Equal(Path.GetFileName(sSource), typFile.Filename)

            Assert.True(clsFile.SaveToLocalDisk(typFile, sTarget, typConnection))
            Assert.Equal("manifest 42", File.ReadAllText(sTarget))
            ' A file that is not there gives an empty structure.
            Assert.Null(clsFile.GetLocalFile(sSource & ".gone", typConnection).FileContent)
        Finally
            ' File.Delete does not throw for a path that does not exist, so this cleanup also
            ' works when the copy was never written.
            File.Delete(sSource)
            File.Delete(sTarget)
        End Try
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LookUpFieldsTakeTheSystemsColourOrTheDefault()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Colours are compared through ToArgb because Color equality also compares names, so a
        ' named colour and one built from the same numbers would differ.
        Assert.Equal(Drawing.Color.FromArgb(248, 248, 255).ToArgb, clsSystemColour.GetBrowseFieldColour(typConnection).ToArgb)
        ' The colour is stored as RGB(r,g,b) text in the Description column of the
        ' GRID_LOOK_UP_COLOUR row.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('SYS_PREFERENCES', 'GRID_LOOK_UP_COLOUR', 'RGB(200,220,240)')")

        ' No Reset comes before this call, yet the new colour is returned, so the browse colour is
        ' read afresh on each call.
        Assert.Equal(Drawing.Color.FromArgb(200, 220, 240).ToArgb, clsSystemColour.GetBrowseFieldColour(typConnection).ToArgb)
        Assert.Equal(Drawing.Color.LightYellow, clsSystemColour.GetReadonlyColour(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReferenceTablesRowIsLookedUpByCode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDepotID As Long = Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney depot')")
        ' The REFERENCE_TABLE row names the table in Description, its code column in TextField3
        ' and its name column in TextField4.
        Dim lTableID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField3], [TextField4], [FlagField1]) VALUES ('REFERENCE_TABLE', 'DEPOT', 'TMS_Depot', 'Code', 'Name', 0)")

        Dim lID As Long, sCode As String = "SYD", sDescription As String = ""
        ' The reference table is built from that parameter's ID, and a search on the Code field
        ' fills the ID from the depot row and the description from its Name column.
        Assert.True(New clsReferenceTable(lTableID, typConnection).GetDetails(lID, sCode, sDescription, "", "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal(lDepotID, lID)
        Assert.Equal("Sydney depot", sDescription)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AShiftsTimeLeftIsItsWorkingHoursLessThePlannedBatches()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' An 8-hour shift with a 30-minute break, 3.5 hours of batches planned at work centre 4 on 2 March.
        Dim lShiftID As Long = Add(typConnection, "INSERT INTO [Shift] ([Code], [Name], [OverallHours], [BreakMinutes]) VALUES ('DAY', 'Day shift', 8, 30)")
        ' The two plans of 2.0 and 1.5 hours add up to 3.5 hours on this shift at work centre 4.
        For Each dHours In {2.0, 1.5}
            Add(typConnection, "INSERT INTO [FML_BatchCardPlan] ([WorkCentreID], [ShiftID], [ShiftStartDate], [DurationHours]) VALUES (4, @p0, @p1, @p2)", lShiftID, #2026-03-02 06:00#, dHours)
        Next

        ' 8 hours less the 0.5-hour break less the 3.5 planned hours leaves 4. The date is passed
        ' without a time and still matches plans that start at 06:00.
        Assert.Equal(4D, clsPlanMoveScheduledItems.GetAvailableShiftTime(#2026-03-02#, 4, lShiftID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TwoRecordsCompareEqualPastTheLinksMarkedToBeIgnored()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLabel As New cls_CustomerOrderShipmentDetailLabel With {.ItemNo = 1, .Barcode = "CN1-1", ._CustomerOrderShipmentDetail = New cls_CustomerOrderShipmentDetail With {.ID = 1}}
        ' This label differs from the first only in the ID of its linked shipment detail, 2
        ' instead of 1.
        Dim typSame As New cls_CustomerOrderShipmentDetailLabel With {.ItemNo = 1, .Barcode = "CN1-1", ._CustomerOrderShipmentDetail = New cls_CustomerOrderShipmentDetail With {.ID = 2}}
        Dim typOther As New cls_CustomerOrderShipmentDetailLabel With {.ItemNo = 1, .Barcode = "CN1-2"}
        Dim lstUnequal As New List(Of String)

        ' The labels compare equal even though their linked details differ, so the linked object
        ' is left out of the comparison.
        Assert.True(clsCommonFunctions.EqualClassValues(typConnection, typLabel, typSame, lstUnequal))
        Assert.False(clsCommonFunctions.EqualClassValues(typConnection, typLabel, typOther, lstUnequal))
        ' The members that differ are written to lstUnequal by name, and that list is reused by
        ' the next call.
        Assert.Contains(lstUnequal, Function(s) s.Contains("Barcode"))
        ' Amounts in a list are compared by their values.
        Assert.False(clsCommonFunctions.EqualClassValues(typConnection, {1.5D}, {2.5D}, lstUnequal))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASignedPdfIsKeptOnTheServerAsTheProofOfDeliveryAndAConsignmentCanBeMarkedAsHavingNone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim clsServer As New FileServerStandIn
        ' Files saved for the POD go to this object, so the saved name and bytes can be checked
        ' below.
        typConnection.chlHandler.ServerInterface = clsServer
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('POD_IMAGE_LOCATION', 'DEFAULT', 'Default', 'pods')")
        Dim lNoPodID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.NoPOD, ManageParameters.ReturnTypes.NumField1)
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000002')")
        Dim sPdf As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N") & ".pdf")
        File.WriteAllText(sPdf, "%PDF-1.4 signed")
        Try
            ' No PODImage is set here: the content comes from the PDF file, and PODImageFilename
            ' supplies the extension.
            Dim typPOD As New cls_POD With {.ConsignmentID = lConsignmentID, .ConsignmentNo = "CN000002", .ActualDeliveryTime = #2026-03-03 09:15#, .PODImageFilename = "signed.pdf"}

            Assert.True(clsPOD.SavePOD(typPOD, sPdf, True, typConnection))
            Dim typKept As SystemPublicInterface.cls_FileStructure = Assert.Single(clsServer.SavedFiles)
            Assert.Equal("POD_CN000002_1.pdf", typKept.Filename)
            ' The text written holds only ASCII characters, so decoding the saved bytes as ASCII
            ' gives the same text back.
            Assert.Equal("%PDF-1.4 signed", Text.Encoding.ASCII.GetString(typKept.FileContent))
            ' The consignment row is updated to hold the server's file name, not the name that was
            ' supplied.
            Assert.Equal("POD_CN000002_1.pdf", typConnection.dbcConnector.GetDataTable("SELECT [PODImageFilename] FROM [TMS_Consignment]").Rows(0)(0))
        Finally
            File.Delete(sPdf)
        End Try
        ' The status IDs are kept for the process: this database's are read afresh and not left behind.
        Try
            TransportJobsTests.ClearStatusLists()
            ' SetConsignmentToNoPOD writes the NoPOD status ID, read from this database, to the
            ' consignment's PhysicalStatusID.
            Assert.True(clsPOD.SetConsignmentToNoPOD(lConsignmentID, typConnection))
            Assert.Equal(lNoPodID, CLng(typConnection.dbcConnector.GetDataTable("SELECT [PhysicalStatusID] FROM [TMS_Consignment]").Rows(0)(0)))
        Finally
            ' Being in Finally, the lists are cleared even when an assert above fails.
            TransportJobsTests.ClearStatusLists()
        End Try
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
