''' <summary>
''' The services' jobs on the stand-in database: a warehouse's aisles, documents kept against
''' CRM notes and other records, the trigger queue, support incident details and activity, and the sync logs.
''' </summary>
Public Class ServicesDocumentsLogsAndDefaultsTests

    Private Shared Sub AddBin(lWarehouseID As Long, sCode As String, iAisle As Integer, typConnection As clsConnectionVars)
        ' Inserts a bin row directly with named parameters so the aisle lookups below have known
        ' data. The assertion fails the test at once if the insert is refused.
        Dim colParameters As New Hashtable From {{"@WarehouseID", lWarehouseID}, {"@Code", sCode}, {"@Aisle", iAisle}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Aisle]) VALUES (@WarehouseID, @Code, @Aisle)", colParameters))
    End Sub

    <Fact>
    Public Sub AislesOfAWarehouseAreFoundByNumberAndByLetter()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Warehouse 1 gets aisle 1 (two bins) and aisle 3, and warehouse 2 gets aisle 2. Each code
        ' starts with its aisle's letter.
        AddBin(1, "A-01-01", 1, typConnection)
        AddBin(1, "A-01-02", 1, typConnection)
        AddBin(1, "C-01-01", 3, typConnection)
        AddBin(2, "B-01-01", 2, typConnection)

        ' The arguments are the aisle number, then the warehouse. Aisle 3 in warehouse 1 gives C,
        ' and aisle 2 in warehouse 1 has no bin, so it gives "". With warehouse 0, aisle 2's B is
        ' found in warehouse 2, so 0 is expected to search every warehouse.
        Assert.Equal("C", clsBinLocationByAisle.GetAisleByAisleCode(3, 1, typConnection))
        Assert.Equal("", clsBinLocationByAisle.GetAisleByAisleCode(2, 1, typConnection))
        Assert.Equal("B", clsBinLocationByAisle.GetAisleByAisleCode(2, 0, typConnection))

        ' The aisle box of warehouse 1 takes the typed letter and shows the aisle's number.
        Dim lID As Long = 0, sCode As String = "C", sDescription As String = ""
        ' lID, sCode and sDescription are changed by the call. The user types C with warehouse "1"
        ' as the filter, and sCode comes back as the aisle number 3 while sDescription holds the
        ' letter.
        Assert.True(New clsBinLocationByAisle().GetDetails(lID, sCode, sDescription, "1", "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal("3", sCode)
        Assert.Equal("C", sDescription)
        sCode = "B"
        ' B exists only in warehouse 2, so under warehouse 1's filter it is not found. GetDetails
        ' returns False and logs no message, as the empty history shows.
        Assert.False(New clsBinLocationByAisle().GetDetails(lID, sCode, sDescription, "1", "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CrmNoteDocumentsAreSavedAndListedWithTheirAuthor()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A user row is inserted directly so CreateByID points at a real user, whose Username the
        ' CRM listing joins in.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        Dim lUserID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [User] WHERE [Username] = 'ANNA'").Rows(0)(0))
        Dim typDocument As New cls_DocumentMaster With {.CRMNoteID = 12, .CreateByID = lUserID, .DocumentPath = "\\server\crm", .DocumentName = "quote.pdf"}

        ' The insert is expected to set typDocument.ID, which the update and the read use.
        Assert.True(clsDocumentMaster.InsertDocumentMaster(typDocument, typConnection))
        typDocument.DocumentName = "quote-v2.pdf"
        Assert.True(clsDocumentMaster.UpdateDocumentMaster(typDocument, typConnection))
        Assert.Equal("quote-v2.pdf", clsDocumentMaster.GetDocumentMaster(typDocument.ID, typConnection).DocumentName)

        ' GetDocumentMaster_CRMID returns a DataSet filtered by CRM note ID, with the author's
        ' Username beside the document columns. Note 13 has no documents, so it gives an empty
        ' table.
        Dim drDocument As DataRow = clsDocumentMaster.GetDocumentMaster_CRMID(12, typConnection).Tables(0).Rows(0)
        Assert.Equal("ANNA", drDocument("Username").ToString)
        Assert.Equal("quote-v2.pdf", drDocument("DocumentName").ToString)
        Assert.Equal(0, clsDocumentMaster.GetDocumentMaster_CRMID(13, typConnection).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DocumentFileIsSavedFoundByNameAndDeactivated()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The apostrophe in LocalName checks that the name survives saving and the lookup by name
        ' unchanged.
        Dim typFile As New cls_DocumentFile With {.ReferenceID = 40, .LocalName = "O'Brien contract.pdf", .NameOnServer = "40_1.pdf", .DocumentFileType = "pdf",
                                                  .Description = "Contract", .SavedDate = #2026-05-04#, .Version = 1, .Active = DBConnector.YesNoType.Yes}

        Assert.True(clsDocumentFile.InsertDocumentFile(typFile, typConnection))
        ' GetDocumentFileID looks a file up by LocalName and returns 0 when no file has that name,
        ' as the other.pdf check below shows.
        Dim lFileID As Long = clsDocumentFile.GetDocumentFileID("O'Brien contract.pdf", typConnection)
        Assert.NotEqual(0L, lFileID)
        Dim typRead As cls_DocumentFile = clsDocumentFile.DocumentFile(lFileID, typConnection)
        Assert.Equal("40_1.pdf", typRead.NameOnServer)
        Assert.Equal(#2026-05-04#, typRead.SavedDate)

        typRead.Version = 2
        ' SaveDocumentFile is called on an object that already has an ID. The version change must
        ' persist alongside the separate change of the active flag.
        Assert.True(clsDocumentFile.SaveDocumentFile(typRead, typConnection))
        ' The active flag is changed by its own call, after the save, so the read-back must show
        ' both Version 2 and No.
        Assert.True(clsDocumentFile.ChangeActiveStatusofDocumentFile(lFileID, DBConnector.YesNoType.No, typConnection))
        typRead = clsDocumentFile.DocumentFile(lFileID, typConnection)
        Assert.Equal(2, typRead.Version)
        Assert.Equal(DBConnector.YesNoType.No, typRead.Active)
        Assert.Equal(0L, clsDocumentFile.GetDocumentFileID("other.pdf", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StoredDocumentsOfARecordAreCountedByTheirCategorysType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The reference-type and document-type IDs are taken as NumField1 of the parameter rows
        ' found by enum value. The two categories are new parameter rows.
        Dim lCreditorRefID As Long = clsParamVar.GetID(typConnection, "DOC_STORAGE_REF_TYPE", e_DocumentStorage_RefType.Creditor, ManageParameters.ReturnTypes.NumField1)
        Dim lDebtorRefID As Long = clsParamVar.GetID(typConnection, "DOC_STORAGE_REF_TYPE", e_DocumentStorage_RefType.Debtor, ManageParameters.ReturnTypes.NumField1)
        Dim lInvoiceTypeID As Long = clsParamVar.GetID(typConnection, "DOC_STORAGE_DOC_TYPE", e_DocumentStorage_DocType.ThirdPartyInvoice, ManageParameters.ReturnTypes.NumField1)
        Dim lInvoiceCategoryID As Long = TestDatabase.AddParam(typConnection, "DOCUMENT_STORAGE_CATEGORY", "INVOICES", 0)
        Dim lOtherCategoryID As Long = TestDatabase.AddParam(typConnection, "DOCUMENT_STORAGE_CATEGORY", "OTHER", 0)
        ' Setting NumField2 of INVOICES to the third-party-invoice type gives the category that
        ' type. Documents are then counted by type through their category.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [NumField2] = @TypeID WHERE [ID] = @ID", New Hashtable From {{"@TypeID", lInvoiceTypeID}, {"@ID", lInvoiceCategoryID}}))
        ' Four rows are stored against reference 9: creditor/INVOICES active, creditor/OTHER
        ' active, creditor/INVOICES inactive and debtor/INVOICES active.
        For Each oDocument In {({lCreditorRefID, lInvoiceCategoryID, 1L}), ({lCreditorRefID, lOtherCategoryID, 1L}), ({lCreditorRefID, lInvoiceCategoryID, 0L}), ({lDebtorRefID, lInvoiceCategoryID, 1L})}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [DocumentStorage] ([ReferenceTypeID], [ReferenceID], [CategoryID], [Filename], [Active]) VALUES (@RefTypeID, 9, @CategoryID, 'scan.pdf', @Active)",
                                                           New Hashtable From {{"@RefTypeID", oDocument(0)}, {"@CategoryID", oDocument(1)}, {"@Active", oDocument(2)}}))
        Next

        ' Only active rows count, so the creditor has 2 documents, and 1 of them is in a category
        ' of the invoice type. The debtor's dataset holds its single row.
        Assert.Equal(2, clsDocumentStorage.CountDocumentStorageDocs(typConnection, 9, e_DocumentStorage_RefType.Creditor))
        Assert.Equal(1, clsDocumentStorage.CountDocumentStorageDocs(typConnection, 9, e_DocumentStorage_RefType.Creditor, e_DocumentStorage_DocType.ThirdPartyInvoice))
        Assert.Equal(1, clsDocumentStorage.GetDocumentStorageDTS(typConnection, 9, e_DocumentStorage_RefType.Debtor).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub QueuedChangeIsHandedToItsActionOnce()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typChange As New cls_TriggerQueue With {.ReferenceTypeEnum = e_TriggerReferenceType.ManifestLine, .ReferenceID = 31, .FieldName = "TrackingStatusID",
                                                    .OldValue = "2", .NewValue = "5", .LogDateTime = #2026-05-04 10:30:00#, .UserID = 3}
        Assert.True(clsTriggerQueue.InsertTriggerQueue(typChange, typConnection))

        ' Rows are requested by reference type, action and field name. The action names which
        ' consumer the queue entry is waiting on.
        Dim dtsToDo As DataSet = clsTriggerQueue.Get_TriggerQueue_ActionToProcess(typConnection, e_TriggerReferenceType.ManifestLine, e_TriggerAction.AuditLog_ManifestLine, "TrackingStatusID")
        Assert.Equal(1, dtsToDo.Tables(0).Rows.Count)
        ' With exactly one row waiting, Populate_TriggerQueue builds the object from that row.
        Dim typQueued As cls_TriggerQueue = clsTriggerQueue.Populate_TriggerQueue(dtsToDo, typConnection)
        Assert.Equal("5", typQueued.NewValue)
        Assert.Equal(31L, typQueued.ReferenceID)

        Assert.True(clsTriggerQueue.TriggerQueue_ActionProcessed(typConnection, typQueued, e_TriggerAction.AuditLog_ManifestLine))
        Assert.True(clsTriggerQueue.TriggerQueue_ActionProcessed(typConnection, typQueued, e_TriggerAction.AuditLog_ManifestLine))
        Assert.Equal(0, clsTriggerQueue.Get_TriggerQueue_ActionToProcess(typConnection, e_TriggerReferenceType.ManifestLine, e_TriggerAction.AuditLog_ManifestLine).Tables(0).Rows.Count)
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [TriggerQueue_ManifestLine] WHERE [ManifestLineID] = 31").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DepartmentIsFoundWithEveryDepartmentUnderIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Builds the tree STORE, FOOD under it, and DAIRY under FOOD, plus GARDEN at the top.
        ' DAIRY is inactive.
        Assert.True(clsDepartment.InsertWMS_Department(New cls_WMS_Department With {.Code = "STORE", .Description = "Store", .Active = DBConnector.YesNoType.Yes}, typConnection))
        Dim lStoreID As Long = clsDepartment.GetWMS_Department(" WHERE [Code] = 'STORE'", typConnection).ID
        Assert.True(clsDepartment.InsertWMS_Department(New cls_WMS_Department With {.Code = "FOOD", .Description = "Food", .ParentDepartmentID = lStoreID, .Active = DBConnector.YesNoType.Yes}, typConnection))
        Dim lFoodID As Long = clsDepartment.GetWMS_Department(" WHERE [Code] = 'FOOD'", typConnection).ID
        Assert.True(clsDepartment.InsertWMS_Department(New cls_WMS_Department With {.Code = "DAIRY", .Description = "Dairy", .ParentDepartmentID = lFoodID, .CanContainProductFlag = 1, .Active = DBConnector.YesNoType.No}, typConnection))
        Assert.True(clsDepartment.InsertWMS_Department(New cls_WMS_Department With {.Code = "GARDEN", .Description = "Garden", .Active = DBConnector.YesNoType.Yes}, typConnection))

        ' The result is expected to include the starting department itself, to list parents before
        ' children and to include inactive ones: STORE, FOOD, DAIRY. Starting from FOOD, the IDs
        ' are FOOD and DAIRY, a count of 2.
        Assert.Equal({"STORE", "FOOD", "DAIRY"}, clsDepartment.FindAllChildDepartments(lStoreID, typConnection).Select(Function(d) d.Code).ToArray)
        Assert.Equal(2, clsDepartment.FindAllChildDepartmentIDs(lFoodID, typConnection).Count)
        ' Three of the four departments are expected, which matches True keeping only active ones:
        ' STORE, FOOD and GARDEN.
        Assert.Equal(3, clsDepartment.GetAllDepartments(True, typConnection).Count)
        Assert.True(clsDepartment.IsExist_WMS_Department("FOOD", typConnection))
        ' Passing FOOD's own ID leaves it out of the duplicate check.
        Assert.False(clsDepartment.IsExist_WMS_Department("FOOD", typConnection, lFoodID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SupportTimeSpentIsLoggedFromStartToEnd()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Starts an activity entry for incident 21. Its StartDate comes back from the database and
        ' is used to compute the end time.
        Assert.True(clsSupport_Notes.InsertActivityHistory(21, typConnection))
        Dim drEntry As DataRow = clsSupport_Notes.GetActivityHistory(21, typConnection).Tables(0).Rows(0)
        Dim dtStart As Date = CDate(drEntry("StartDate"))

        ' The end time is passed as text, 45 minutes after the stored start. TimeSpent must read
        ' back as 45, so it is kept in minutes.
        Assert.True(clsSupport_Notes.UpdateActivityHistory(21, CLng(drEntry("ID")), dtStart.AddMinutes(45).ToString, typConnection))
        drEntry = clsSupport_Notes.GetActivityHistory(21, typConnection, CLng(drEntry("ID"))).Tables(0).Rows(0)
        Assert.Equal(45, CInt(drEntry("TimeSpent")))
        ' Incident 22 has no entries, so its table is empty rather than missing.
        Assert.Equal(0, clsSupport_Notes.GetActivityHistory(22, typConnection).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SyncIsLoggedOnceWithItsResult()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The config's ID becomes the log's SyncConfigID, its status the Result, and
        ' RecordsUpdated is carried into the log.
        Dim typConfig As New cls_SyncConfig With {.ID = 6, .SyncStatus = SyncStatus.Completed, .RecordsUpdated = 14}

        Assert.True(clsSyncLog.InsertSyncLog(typConnection, typConfig, "Debtors synced"))
        Dim lstLogs As List(Of cls_SyncLog) = clsSyncLog.GetSyncLogList(" WHERE [SyncConfigID] = 6", typConnection)
        Assert.Single(lstLogs)
        ' Result is stored as a number, so the enum is converted to Long for the comparison.
        Assert.Equal(CLng(SyncStatus.Completed), lstLogs(0).Result)
        Assert.Equal(14L, lstLogs(0).RecordsUpdated)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SyncJobRunIsLoggedWithTheRecordsItSent()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The run is logged at its start with no end time. It is completed by an update after its
        ' records are written.
        Assert.True(clsSYN_JobLog.InsertSYN_JobLog(New cls_SYN_JobLog With {.JobID = 2, .ScheduleID = 3, .DatabaseID = 4, .StartDateTime = #2026-05-04 09:00:00#}, typConnection))
        Dim typRun As cls_SYN_JobLog = clsSYN_JobLog.GetSYN_JobLog(" WHERE [JobID] = 2", typConnection)
        ' JogLogID links the record to the run, so it is set to the ID of the run read back.
        Assert.True(clsSYN_Records.InsertSYN_Records(New cls_SYN_Records With {.JogLogID = typRun.ID, .ReferenceTypeID = 1, .ReferenceID = 77, .SyncDateTime = #2026-05-04 09:01:00#}, typConnection))
        typRun.EndDateTime = #2026-05-04 09:02:00#
        typRun.RecordCount = 1
        typRun.Successful = DBConnector.YesNoType.Yes
        Assert.True(clsSYN_JobLog.UpdateSYN_JobLog(typRun, typConnection))

        ' Reading the run back by ID checks that the update stored the end time and the success
        ' flag.
        typRun = clsSYN_JobLog.GetSYN_JobLog(typRun.ID, typConnection)
        Assert.Equal(DBConnector.YesNoType.Yes, typRun.Successful)
        Assert.Equal(#2026-05-04 09:02:00#, typRun.EndDateTime)
        Assert.Equal(77L, clsSYN_Records.GetSYN_Records(" WHERE [JogLogID] = " & typRun.ID, typConnection).ReferenceID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SyncFixScriptIsSavedOnceUnderItsName()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typScript As New cls_SyncFixScripts With {.Name = "Reset GUIDs", .SQLStatement = "UPDATE [Debtor] SET [GUID] = NULL", .EnteredByID = 2, .Notes = "After a restore"}

        ' IsExist_SyncFixScripts checks by name, and its optional third argument is an ID to leave
        ' out.
        Assert.False(clsSyncFixScripts.IsExist_SyncFixScripts("Reset GUIDs", typConnection))
        ' SaveSyncFixScripts creates the script here. Called again below with the read-back
        ' object, it must change that script, since the list still holds a single entry.
        Assert.True(clsSyncFixScripts.SaveSyncFixScripts(typScript, typConnection))
        Dim typRead As cls_SyncFixScripts = clsSyncFixScripts.GetSyncFixScripts(" WHERE [Name] = 'Reset GUIDs'", typConnection)
        Assert.True(clsSyncFixScripts.IsExist_SyncFixScripts("Reset GUIDs", typConnection))
        Assert.False(clsSyncFixScripts.IsExist_SyncFixScripts("Reset GUIDs", typConnection, typRead.ID))
        typRead.Notes = "After a site restore"
        Assert.True(clsSyncFixScripts.SaveSyncFixScripts(typRead, typConnection))
        Dim lstScripts As List(Of cls_SyncFixScripts) = clsSyncFixScripts.GetSyncFixScriptsList("", typConnection)
        Assert.Single(lstScripts)
        Assert.Equal("After a site restore", lstScripts(0).Notes)
        ' The SQL text is only stored and compared as text here, and must come back unchanged.
        Assert.Equal("UPDATE [Debtor] SET [GUID] = NULL", lstScripts(0).SQLStatement)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DefaultOpeningHoursAreTakenOverByAReceiver()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' MON's parameter row is given the number 2, which comes back below as StartDayEnum.
        Dim lMondayID As Long = TestDatabase.AddParam(typConnection, "DAYOFWEEK", "MON", 2)
        ' The default hours of receivers (SenderReceiverID 0): a closing time before the opening one is read as afternoon.
        Assert.True(clsOpenTimes.InsertOpenTimes(New cls_OpenTimes With {.Type = ReferenceType.SENDERRECEIVER, .StartDayID = lMondayID,
                                                                         .StartTime = #8:00:00 AM#, .EndTime = #5:00:00 AM#, .Description = "Weekday"}, typConnection))

        ' The final True asks for the defaults. With receiver 15 having no hours yet, the dataset
        ' holds the default rows of receiver 0.
        Dim dtsDefaults As DataSet = clsOpenTimes.GetOpenTimesDataSet(typConnection, ReferenceType.SENDERRECEIVER, 15, True)
        ' Saving that dataset under receiver 15 gives the receiver the defaults, so the read-back
        ' shows SenderReceiverID 15.
        Assert.True(clsOpenTimes.UpdateOpenTimesDataset(dtsDefaults, ReferenceType.SENDERRECEIVER, 15, typConnection))

        Dim typHours As cls_OpenTimes = clsOpenTimes.Populate_OpenTimes(clsOpenTimes.GetOpenTimesDataSet(typConnection, ReferenceType.SENDERRECEIVER, 15), typConnection)
        Assert.Equal(15L, typHours.SenderReceiverID)
        ' Only StartDayID was set, yet EndDayID reads back as Monday, so the end day is expected
        ' to default to the start day. The day's code comes through _StartDayCode.
        Assert.Equal(2, typHours.StartDayEnum)
        Assert.Equal(lMondayID, typHours.EndDayID)
        Assert.Equal("MON", typHours._StartDayCode)
        Assert.Equal("08:00", typHours.StartTime.ToString("HH:mm"))
        ' The closing time was entered as 5:00 AM. It falls before the 08:00 opening, so it reads
        ' back as 17:00.
        Assert.Equal("17:00", typHours.EndTime.ToString("HH:mm"))
        ' Receiver 16 was never given the defaults, so without the defaults flag it has no rows.
        Assert.Equal(0, clsOpenTimes.GetOpenTimesDataSet(typConnection, ReferenceType.SENDERRECEIVER, 16).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OpeningHoursDeletedInTheGridAreLeftOutWhenTheHoursAreSaved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        For Each sDay In {"MON", "TUE"}
            ' MON and TUE get the numbers 2 and 3.
            Dim lDayID As Long = TestDatabase.AddParam(typConnection, "DAYOFWEEK", sDay, If(sDay = "MON", 2, 3))
            Assert.True(clsOpenTimes.InsertOpenTimes(New cls_OpenTimes With {.Type = ReferenceType.SENDERRECEIVER, .SenderReceiverID = 15, .StartDayID = lDayID, .EndDayID = lDayID,
                                                                             .StartTime = #8:00:00 AM#, .EndTime = #5:00:00 PM#, .Description = sDay}, typConnection))
        Next
        Dim dtsHours As DataSet = clsOpenTimes.GetOpenTimesDataSet(typConnection, ReferenceType.SENDERRECEIVER, 15)
        ' The user deletes Monday's row in the grid and saves.
        dtsHours.Tables(0).Select("Description = 'MON'").Single().Delete()

        ' In ADO.NET, Delete only marks the row as Deleted and leaves it in the table. The save
        ' must turn that mark into a removal and leave TUE in place.
        Assert.True(clsOpenTimes.UpdateOpenTimesDataset(dtsHours, ReferenceType.SENDERRECEIVER, 15, typConnection))

        Dim dtsSaved As DataSet = clsOpenTimes.GetOpenTimesDataSet(typConnection, ReferenceType.SENDERRECEIVER, 15)
        Assert.Equal("TUE", dtsSaved.Tables(0).Rows.Cast(Of DataRow).Single()("Description"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ImageIsStoredAgainstItsRecordAndReplaced()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' ImageContent is a byte array, and the test compares the bytes read back.
        Dim typImage As New cls_ImageStore With {.ReferenceTypeID = 3, .ReferenceID = 50, .ImageContent = {1, 2, 3, 4}, .EnteredByID = 2, .EnteredDate = #2026-05-04#}

        Assert.True(clsImageStore.SaveImageStore(typImage, typConnection))
        Dim typRead As cls_ImageStore = clsImageStore.GetImageStore(" WHERE [ReferenceTypeID] = 3 AND [ReferenceID] = 50", typConnection)
        Assert.Equal(New Byte() {1, 2, 3, 4}, typRead.ImageContent)
        typRead.ImageContent = {9, 8}
        typRead.LastUserID = 4
        ' Saving the read-back object again replaces the content in place. The list still holds
        ' one image, EnteredByID stays 2 and LastUserID becomes 4.
        Assert.True(clsImageStore.SaveImageStore(typRead, typConnection))

        Dim lstImages As List(Of cls_ImageStore) = clsImageStore.GetImageStoreList(" WHERE [ReferenceID] = 50", typConnection)
        Assert.Single(lstImages)
        Assert.Equal(New Byte() {9, 8}, lstImages(0).ImageContent)
        Assert.Equal(2L, lstImages(0).EnteredByID)
        Assert.Equal(4L, lstImages(0).LastUserID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ImportedPackageLabelIsFoundForItsBatchCardAndUndoneOnReversal()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Finds the BATCH_CARD preference group and sets its AUTO_IMPORT_WORKCENTRE default to 4,
        ' the work centre the batch card below uses.
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "BATCH_CARD").ID
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'AUTO_IMPORT_WORKCENTRE', 4)", New Hashtable From {{"@GroupID", lGroupID}}))
        Assert.True(clsPackageDetailImport.InsertWMS_PackageDetailImport(New cls_WMS_PackageDetailImport With {.SSCC = "393000000000000017", .ProductCode = "FG1", .SerialBatch = "B100", .Quantity = 24,
                                                                                                             .DateTimePrinted = #2026-05-04 10:15:00#, .DocumentID = 9, .DocumentType = 1, .ImportStatus = 1}, typConnection))
        Dim lCount As Long = 0
        ' Success comes back as the Boolean result, and the count is written into lCount.
        Assert.True(clsPackageDetailImport.Count_PackageDetailImport(" WHERE [DocumentID] = 9", lCount, typConnection))
        Assert.Equal(1L, lCount)

        Dim typBatchCard As New cls_FML_BatchCard With {.ID = 9}
        typBatchCard.FMWorkCentre.WorkCentreID = 4
        ' The label carries product, batch, quantity and print time but no SSCC.
        ' FindImportedRecord fills the SSCC from the matching import row for batch card 9 at work
        ' centre 4.
        Dim typLabel As New cls_WMS_PackageDetailImport With {.ProductCode = "FG1", .SerialBatch = "B100", .Quantity = 24, .DateTimePrinted = #2026-05-04 10:15:00#}
        Assert.True(clsPackageDetailImport.FindImportedRecord(typBatchCard, typLabel, typConnection))
        Assert.Equal("393000000000000017", typLabel.SSCC)

        typBatchCard._IsReversal = True
        ' With _IsReversal set, ImportStatus must go back from 1 to 0. The row is read back
        ' through typLabel.ID, which the find above must have filled.
        Assert.True(clsPackageDetailImport.UndoImportedRecord(typBatchCard, typLabel, typConnection))
        Assert.Equal(0L, clsPackageDetailImport.GetWMS_PackageDetailImport(typLabel.ID, typConnection).ImportStatus)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ServiceChargeIsNumberedAndSavedWithItsLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A debtor row is inserted so the charge's Customer can be joined back with its name.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D001', 'Acme Stores')"))
        Dim lDebtorID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [Debtor] WHERE [DebtorNo] = 'D001'").Rows(0)(0))
        Dim typCharge As New cls_WMS_ServiceCharge With {.DebtorID = lDebtorID, .WarehouseID = 1, .ChargeDate = #2026-05-04#, .CustomerReference = "PO-77", .SubTotal = 150D, .Tax = 15, .ChargeTotal = 165D}
        typCharge.ServiceChargeLines = {New cls_WMS_ServiceChargeLine With {.ChargeQuantity = 10, .ChargeRate = 5, .LineTotal = 50, .Notes = "Handling"},
                                        New cls_WMS_ServiceChargeLine With {.ChargeQuantity = 2, .ChargeRate = 50, .LineTotal = 100, .Notes = "Storage"}}

        ' The insert returns the allocated charge number, expected to start with SC, and sets
        ' typCharge.ID.
        Dim sChargeNo As String = clsServiceCharge.InsertWMS_ServiceCharge(typCharge, WMS_CommonFunction.e_SystemType.WMS, typConnection)
        Assert.StartsWith("SC", sChargeNo)
        ' The True argument loads the lines together with the header.
        Dim typRead As cls_WMS_ServiceCharge = clsServiceCharge.GetWMS_ServiceCharge(typCharge.ID, typConnection, True)
        Assert.Equal(sChargeNo, typRead.ServiceChargeNo)
        Assert.Equal("Acme Stores", typRead.Customer.DebtorName)
        Assert.Equal({"Handling", "Storage"}, typRead.ServiceChargeLines.Select(Function(l) l.Notes).ToArray)

        ' An edit keeps only the lines the charge now holds.
        typRead.ServiceChargeLines = {typRead.ServiceChargeLines(1)}
        typRead.ChargeTotal = 110D
        ' Only the Storage line is kept and the total becomes 110. The update must delete the
        ' Handling line, not just save the line that remains.
        Assert.True(clsServiceCharge.UpdateWMS_ServiceCharge(typRead, typConnection))
        typRead = clsServiceCharge.GetWMS_ServiceCharge(typCharge.ID, typConnection, True)
        Assert.Equal(110D, typRead.ChargeTotal)
        Assert.Equal({"Storage"}, typRead.ServiceChargeLines.Select(Function(l) l.Notes).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheMostSpecificChargingDefaultOfAPrincipalIsChosen()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEachID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "EACH", 0)
        Dim lPalletID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "PALLET", 0)
        ' The three defaults are: one with no principal or warehouse charging EACH, principal 5 in
        ' warehouse 1 charging PALLET, and an inactive row for principal 5 in warehouse 2.
        Assert.True(clsPrincipalDefault.InsertWMS_PrincipalDefault(New cls_PrincipalDefault With {.CustOrderChargingUOM = lEachID}, typConnection))
        Assert.True(clsPrincipalDefault.InsertWMS_PrincipalDefault(New cls_PrincipalDefault With {.PrincipalID = 5, .WarehouseID = 1, .CustOrderChargingUOM = lPalletID}, typConnection))
        Assert.True(clsPrincipalDefault.InsertWMS_PrincipalDefault(New cls_PrincipalDefault With {.PrincipalID = 5, .WarehouseID = 2, .CustOrderChargingUOM = lEachID, .Active = DBConnector.YesNoType.No}, typConnection))

        ' Principal 5 in warehouse 1 takes its own PALLET. In warehouse 2 its row is inactive, so
        ' the general EACH applies. Principal 6 has no row and also falls back to EACH.
        Assert.Equal("PALLET", clsPrincipalDefault.GetPrincipalDefault(5, 1, 3, typConnection)._CO_ChargingUOMCode)
        Assert.Equal("EACH", clsPrincipalDefault.GetPrincipalDefault(5, 2, 3, typConnection)._CO_ChargingUOMCode)
        Assert.Equal("EACH", clsPrincipalDefault.GetPrincipalDefault(6, 1, 3, typConnection)._CO_ChargingUOMCode)
        ' Exists matches on principal and warehouse and, as the warehouse-2 check shows, counts an
        ' inactive row too.
        Assert.True(clsPrincipalDefault.Exists(New cls_PrincipalDefault With {.PrincipalID = 5, .WarehouseID = 2}, typConnection))
        Assert.False(clsPrincipalDefault.Exists(New cls_PrincipalDefault With {.PrincipalID = 6, .WarehouseID = 2}, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheConsignmentDefaultsOfTheClosestSenderReceiverAndCustomerApply()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Stores one default for receiver 8 alone and one for sender 3, receiver 8 and debtor 20.
        Assert.True(clsSenderReceiverDefault.InsertSenderReceiverDefault(New cls_SenderReceiverDefault With {.ReceiverID = 8, .Active = DBConnector.YesNoType.Yes, .MandatoryWeightFlag = DBConnector.YesNoType.Yes}, typConnection))
        Assert.True(clsSenderReceiverDefault.InsertSenderReceiverDefault(New cls_SenderReceiverDefault With {.SenderID = 3, .ReceiverID = 8, .DebtorID = 20, .Active = DBConnector.YesNoType.Yes, .ApplyHandUnloadFlag = DBConnector.YesNoType.Yes}, typConnection))

        ' The exact sender, receiver and debtor match wins and brings ApplyHandUnloadFlag. Sender
        ' 4 with debtor 21 matches only the receiver-8 default, so MandatoryWeightFlag is Yes and
        ' hand unload is No.
        Dim typDefault As cls_SenderReceiverDefault = clsSenderReceiverDefault.GetSenderReceiverDefault(3, 8, 20, typConnection)
        Assert.Equal(DBConnector.YesNoType.Yes, typDefault.ApplyHandUnloadFlag)
        typDefault = clsSenderReceiverDefault.GetSenderReceiverDefault(4, 8, 21, typConnection)
        Assert.Equal(DBConnector.YesNoType.Yes, typDefault.MandatoryWeightFlag)
        Assert.Equal(DBConnector.YesNoType.No, typDefault.ApplyHandUnloadFlag)

        typDefault.MandatoryCubicFlag = DBConnector.YesNoType.Yes
        ' The update changes the receiver-only default that was returned, which is then read back
        ' by its ID.
        Assert.True(clsSenderReceiverDefault.UpdateSenderReceiverDefault(typDefault, typConnection))
        Assert.Equal(DBConnector.YesNoType.Yes, clsSenderReceiverDefault.GetSenderReceiverDefault(typDefault.ID, typConnection).MandatoryCubicFlag)
        Assert.True(clsSenderReceiverDefault.Exists(typDefault, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
