''' <summary>
''' The services jobs beside the e-mail queue: sync configs, support notes and their histories, CRM
''' and task schedules.
''' </summary>
Public Class SupportJobsTests

    <Fact>
    Public Sub ASyncConfigIsReadByItsIDWithItsClassMembers()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The expected TableName of "SyncConfigProcess" is this FullClassName with the namespace
        ' and the "cls_" prefix removed.
        Dim typConfig As New cls_SyncConfig With {.FullClassName = "DBStructure.cls_SyncConfigProcess", .GUID = Guid.NewGuid, .Active = True, .ChunkSizeGET = 10}
        Assert.True(clsSyncConfig.InsertSyncConfig(typConfig, typConnection))
        ' A second config with a different chunk size (20) means the read has to select by ID
        ' rather than return the first row.
        Assert.True(clsSyncConfig.InsertSyncConfig(New cls_SyncConfig With {.FullClassName = "DBStructure.cls_SyncConfigProcess", .GUID = Guid.NewGuid, .Active = True, .ChunkSizeGET = 20}, typConnection))

        Dim typRead As cls_SyncConfig = clsSyncConfig.GetSyncConfig(typConfig.ID, typConnection)

        Assert.Equal(typConfig.GUID, typRead.GUID)
        Assert.Equal(10, typRead.ChunkSizeGET)
        Assert.Equal("SyncConfigProcess", typRead.TableName)
        ' An ID that matches no row still gives back an object, with ID 0; reading .ID from
        ' Nothing would throw instead.
        Assert.Equal(0L, clsSyncConfig.GetSyncConfig(typConfig.ID + 100, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheParameterListsAreReadByTheirEnumValues()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Each lookup finds the parameter row whose NumField1 holds the given enum value. For
        ' CRM_STATUS, the value 0 gives the Open row and 1 gives the Closed row, as the assertion
        ' below requires.
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "CRM_STATUS", 0, ManageParameters.ReturnTypes.NumField1)
        Dim lClosedID As Long = clsParamVar.GetID(typConnection, "CRM_STATUS", 1, ManageParameters.ReturnTypes.NumField1)
        Dim lInvoiceRefID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lRescheduledID As Long = clsParamVar.GetID(typConnection, "TASKPREVFOLLMONTH", eTaskPrevFollMonth.RunAsRescheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lMailTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lRunTypeID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_RUN_TYPE", EnumEmailLogRunType.Invoice, ManageParameters.ReturnTypes.NumField1)

        ' The constructors take the connection and fill their ID fields from the same parameter
        ' rows looked up above.
        Dim objCRM As New clsCRM_StatusVariables(typConnection)
        Dim objDocRef As New clsDocumentReferenceType(typConnection)
        Dim objTaskMonth As New clsTaskPrevFollMonthVar(typConnection)

        ' Both arrays are compared element by element, so Open and Closed must each line up in
        ' order.
        Assert.Equal({lOpenID, lClosedID}, {objCRM.lStatusID_Open, objCRM.lStatusID_Closed})
        Assert.Equal(lInvoiceRefID, objDocRef.lDebtorInvoice)
        Assert.Equal("Debtor invoice", objDocRef.GetDocumentRefType(eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.Description, typConnection))
        Assert.Equal(lRescheduledID, clsTaskPrevFollMonthVar.GetID(eTaskPrevFollMonth.RunAsRescheduled, typConnection))
        ' GetID and GetEnumValue are inverses: the ID found for RunAsRescheduled maps back to that
        ' same enum value.
        Assert.Equal(eTaskPrevFollMonth.RunAsRescheduled, clsTaskPrevFollMonthVar.GetEnumValue(lRescheduledID, typConnection))
        Assert.Equal("Run as rescheduled", clsTaskPrevFollMonthVar.GetData(lRescheduledID, ManageParameters.ReturnTypes.Description, typConnection))
        Assert.Equal("INVOICE", clsEmailAndExportTypeVar.GetValue(EnumEmailAndExportType.Invoice, typConnection, ManageParameters.ReturnTypes.Code))
        Assert.Equal(EnumEmailAndExportType.Invoice, clsEmailAndExportTypeVar.GetEnumValue(lMailTypeID, typConnection))
        ' With ReturnTypes.ID, GetValue returns the row's ID as a string, so the expected ID goes
        ' through CStr.
        Assert.Equal(CStr(lRunTypeID), clsEmailLogRunTypeVar.GetValue(EnumEmailLogRunType.Invoice, typConnection, ManageParameters.ReturnTypes.ID))
        ' The basic document type list gives the same "Debtor invoice" description as the document
        ' reference list on the line above.
        Assert.Equal("Debtor invoice", New clsBasDocumentTypeVar(typConnection).GetValue(eBasDocumentType.DebtorInvoice, ManageParameters.ReturnTypes.Description, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ATasksFrequencyIsDescribedInWordsAndCopiedWithItsOwnDays()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typFrequency As New cls_TaskFrequency(typConnection) With {.ScheduleType = eTaskScheduleType.IntervalSeconds, .Seconds = 300, .ExcludeWeekends = DBConnector.YesNoType.Yes,
                                                                      .ScheduleStartTime = #8:30:00 AM#, .ScheduleEndTime = #5:00:00 PM#}
        ' The day and time entry lives in a list on the frequency; the expected description below
        ' has no text for it on this interval schedule.
        typFrequency.TaskScheduleDayTime.Add(New cls_TaskScheduleDayTime With {.SchedDay = 1, .TimeFrom = "09:00"})

        ' Clone returns Object, so the result is cast back before its list is edited.
        Dim typCopy As cls_TaskFrequency = CType(typFrequency.Clone(), cls_TaskFrequency)
        typCopy.TaskScheduleDayTime(0).SchedDay = 15

        ' Times are written in 24-hour HH:mm form (08:30, 17:00), and the text ends with a CrLf.
        Assert.Equal("Executes task every 300 seconds, except on Weekends. From 08:30 until 17:00." & vbCrLf, typFrequency.Describe(True))
        ' The original's day stays 1 after the copy's entry is set to 15, so Clone copies the day
        ' and time entries rather than sharing them.
        Assert.Equal(1, typFrequency.TaskScheduleDayTime(0).SchedDay)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheAttachmentsOfSavedMailsAreExtractedToTheTargetFolder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A folder named from a new GUID keeps each run apart from any other; it is removed at the
        ' end of the test.
        Dim sWork As String = Path.Combine(Path.GetTempPath(), "SupportJobsTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(sWork, "in"))
        Dim sCsv As String = "OrderNo,Qty" & vbCrLf & "CO-7,12" & vbCrLf
        ' A hand-built two-part MIME message: a plain-text body, then orders.csv marked as an
        ' attachment and base64-encoded from sCsv.
        File.WriteAllText(Path.Combine(sWork, "in", "000000000001.eml"), String.Join(vbCrLf, {
            "From: orders@acme.test", "Subject: Orders", "Content-Type: multipart/mixed; boundary=""XX""", "",
            "--XX", "Content-Type: text/plain", "", "Today's orders are attached.", "",
            "--XX", "Content-Type: text/csv; name=""orders.csv""", "Content-Transfer-Encoding: base64", "Content-Disposition: attachment; filename=""orders.csv""", "",
            Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(sCsv)), "", "--XX--", ""}))

        ' The test does not create "out" before this call, but it does create "job" before
        ' ExtractAttachment2.
        Assert.True(clsDTEmail.ExtractAttachment(typConnection, New cls_DT_Action With {.SourceDirectory = Path.Combine(sWork, "in"), .TargetDirectory = Path.Combine(sWork, "out")}))

        ' The file must hold exactly sCsv, so the base64 part has to be decoded byte for byte.
        Assert.Equal(sCsv, File.ReadAllText(Path.Combine(sWork, "out", "orders.csv")))
        ' A data transfer job's extract step reads the mail through its message object.
        Directory.CreateDirectory(Path.Combine(sWork, "job"))
        ' This variant also gets SourceFile "*.eml" to select the mail, while the first call was
        ' given only the folders.
        Assert.True(clsDTEmail.ExtractAttachment2(typConnection, New cls_DT_Action With {.SourceDirectory = Path.Combine(sWork, "in"), .SourceFile = "*.eml", .TargetDirectory = Path.Combine(sWork, "job")}))
        Assert.Equal(sCsv, File.ReadAllText(Path.Combine(sWork, "job", "orders.csv")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sWork, True)
    End Sub

    <Fact>
    Public Sub ADataTransferOffersTheActionsOfItsTransferType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The FILE_ZIP row's ID is read with SQL so that the lookup by ID below can be checked
        ' against the enum.
        Dim lZipID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [DT_ActionType] WHERE [Code] = 'FILE_ZIP'").Rows(0)(0))

        Dim tblEmail As DataTable = clsDT_ActionType.GetActionType(typConnection, EnumTransferType.Email)

        ' The Email transfer type offers exactly these three actions, in this order, with the
        ' action code in the Display column.
        Assert.Equal({"EMAIL_GETEMAIL", "EMAIL_SENDEMAIL", "EMAIL_EXTRACTATTACHMENT"}, tblEmail.Rows.Cast(Of DataRow).Select(Function(r) r("Display").ToString).ToArray)
        Assert.Equal(EnumActionType.File_Zip, clsDT_ActionType.GetDT_ActionType(typConnection, lZipID).Enum)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASupportNotesFollowUpsAreKeptAsItsHistoryWhenTheyChange()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector
        ' LoadData fills the shared status IDs; it must run before the note is built, because
        ' lStatusID_Open is read from them.
        clsSupport_StatusVariables.LoadData(typConnection)
        ' Both users are inserted in one multi-row statement; their IDs are found later by
        ' username.
        Assert.True(dbc.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee'), ('BOB', 'Bob Stone')"))
        ' SupportLines is set to an empty array rather than left as Nothing.
        Dim typNote As New cls_Support_Notes With {.NoteDescription = "Printer offline", .TxnDate = #2026-06-01#, .TxnTime = #2026-06-01 14:05:30#,
                                                   .StatusID = clsSupport_StatusVariables.lStatusID_Open, .SupportLines = {},
                                                   .FollowUpByID = clsUser.GetUserID("ANNA", typConnection), .FollowupDate = #2026-06-03#, .FollowUpDescription = "Check the cable"}
        Assert.True(clsSupport_Notes.InsertSupport_Notes(typNote, True, typConnection))
        ' The note is read back so the update starts from what was stored, including its ID.
        typNote = clsSupport_Notes.GetSupport_Notes(typNote.ID, typConnection)
        typNote.FollowUpByID = clsUser.GetUserID("BOB", typConnection)
        typNote.FollowupDate = #2026-06-05#

        Assert.True(clsSupport_Notes.UpdateSupport_Notes(typNote, True, False, New List(Of KeyValuePair(Of String, String)), typConnection))
        Dim tblHistory As DataTable = clsSupportFollowUpHistory.GetSupportFollowUpHistory(typNote.ID, typConnection).Tables(0)

        ' The history holds two rows in order: the follow-up given at insert (ANNA), then the
        ' changed one (BOB). AllocatedToName holds the usernames, not the full names.
        Assert.Equal({"ANNA", "BOB"}, tblHistory.Rows.Cast(Of DataRow).Select(Function(r) r("AllocatedToName").ToString).ToArray)
        ' The second row carries the new follow-up date, and the note's Open status comes with it.
        Assert.Equal(#2026-06-05#, CDate(tblHistory.Rows(1)("FollowUpDate")))
        Assert.Equal("Open", tblHistory.Rows(1)("StatusCode").ToString)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADebtorsInvoiceFallsDueItsTermsAfterTheEndOfItsPeriod()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector
        ' The debtor's terms: 30 days, counted from the end of the document's period (calculation method 3).
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DUE_DATE_CALC_METHODS', 'EOP_TERMS', 'End of period then terms', 3)"))
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField3], [FlagField1]) VALUES ('TRADING_TERMS', '30EOM', '30 days end of month', 30, @Method, 0)", New Hashtable From {{"@Method", dbc.Identity}}))
        ' Each Identity here is the key of the row inserted just before it: the method for the
        ' terms, then the terms for the debtor.
        Assert.True(dbc.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [TermsID]) VALUES ('ACME', 'Acme Pty Ltd', @Terms)", New Hashtable From {{"@Terms", dbc.Identity}}))
        Dim lDebtorID As Long = dbc.Identity
        ' The calendar period runs from the first to the 31st of March, so it contains the invoice
        ' date used below.
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_GL_Calendar] ([GLPeriod], [PeriodStartDate], [PeriodEndDate]) VALUES ('202603', @Start, @End)", New Hashtable From {{"@Start", #2026-03-01#}, {"@End", #2026-03-31#}}))

        ' Worked case: the 10th of March falls in the period ending the 31st, and 30 days after
        ' that end gives the expected 30th of April.
        Assert.Equal(#2026-04-30#, clsDocumentAgeing.GetDueDate(lDebtorID, #2026-03-10#, typConnection, 1))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADebtorsInvoiceOfTheThirtiethOfJanuaryFallsDueOnTheLastDayOfFebruary()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector
        ' The debtor's terms: 30 days from the document's date.
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRADING_TERMS', '30D', '30 days', 30)"))
        ' These terms set no calculation method in NumField3, unlike the period-end case above.
        Assert.True(dbc.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [TermsID]) VALUES ('ACME', 'Acme Pty Ltd', @Terms)", New Hashtable From {{"@Terms", dbc.Identity}}))

        ' Identity here is the debtor just inserted. Adding 30 days to the 30th of January gives
        ' the 1st of March, but the expected due date is the 28th of February.
        Assert.Equal(#2026-02-28#, clsDocumentAgeing.GetDueDate(dbc.Identity, #2026-01-30#, typConnection, 1))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsReportingGroupsAreReplacedWhenItIsSaved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddParam returns the ID of the new group row.
        Dim lFoodID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_REPORTING_GROUP", "FOOD", 0)
        Dim lChilledID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_REPORTING_GROUP", "CHILLED", 0)
        Dim typProduct As New cls_Product With {.Code = "MILK", .LongDescription = "Milk 2L",
                                                .ReportingGroups = {New cls_ProdReportGroup With {.GroupID = lFoodID}, New cls_ProdReportGroup With {.GroupID = lChilledID}}}
        Assert.True(clsProduct.InsertProduct(typProduct, typConnection))
        ' The lambda runs the query again each time it is called, so the second call sees the
        ' state after the update. Groups come back in the order they were inserted.
        Dim fnGroups = Function() clsProdReportGroup.GetProductGroups(typProduct.ID, typConnection).ToTable.Rows.Cast(Of DataRow).Select(Function(r) r("GroupCode").ToString).ToArray
        Assert.Equal({"FOOD", "CHILLED"}, fnGroups())

        ' Only CHILLED is left in the list before the update.
        typProduct.ReportingGroups = {New cls_ProdReportGroup With {.GroupID = lChilledID}}
        Assert.True(clsProduct.UpdateProduct(typProduct, typConnection))

        ' FOOD is gone after the update, so saving replaces the product's groups rather than
        ' adding to them.
        Assert.Equal({"CHILLED"}, fnGroups())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProspectsNameIsKeptPerLanguage()
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        Dim typProspect As New cls_Prospect With {.ProspectNo = "P001", .ProspectName = "Acme Pty Ltd", .Priority = 1, .LastUpdated = Now}
        Assert.True(clsProspect.InsertProspect(typProspect, typConnection))
        ' The system works in several languages.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('SYS_PREFERENCES', 'LANGCOMBO', 'Languages', 1)"))
        ' Reset drops the cached SYS_PREFERENCES values, so the new language flag is seen.
        clsParamVar.Reset(typConnection, "SYS_PREFERENCES")

        ' Edited twice in a second language: its text is kept apart, once, and the base text stays.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        typProspect = clsProspect.GetProspect(typProspect.ID, typConnection)
        typProspect.ProspectName = "Acme GmbH"
        Assert.True(clsProspect.UpdateProspect(typProspect, typConnection))
        typProspect.ProspectName = "Acme AG"
        Assert.True(clsProspect.UpdateProspect(typProspect, typConnection))

        ' In language 2 the read returns the latest edit, "Acme AG".
        Assert.Equal("Acme AG", clsProspect.GetProspect(typProspect.ID, typConnection).ProspectName)
        Assert.True(clsProspect_ML.IsExist_Prospect_ML(typProspect.ID, 2, typConnection))
        ' Two updates in the same language leave one row in the whole table, so the second update
        ' overwrote the first rather than adding a row.
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [Prospect_ML]").Rows.Count)
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        ' In language 1 the base name from the insert is unchanged.
        Assert.Equal("Acme Pty Ltd", clsProspect.GetProspect(typProspect.ID, typConnection).ProspectName)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADriversDocumentsAreReplacedWhenTheDriverIsSaved()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typDriver As New cls_TMS_Driver With {.EmployeeNo = "E042", .Name = "Sam Jones"}
        typDriver.DriverDocuments.Add(New cls_TMS_DriverDocument With {.FileName = "E042_licence.pdf", .DisplayFileName = "Licence", .WhenAdded = #2026-06-01#})
        typDriver.DriverDocuments.Add(New cls_TMS_DriverDocument With {.FileName = "E042_medical.pdf", .DisplayFileName = "Medical", .WhenAdded = #2026-06-02#})
        Assert.True(clsDriver.InsertDriver(typDriver, typConnection))

        ' The licence is removed, leaving only the medical document in the list.
        typDriver.DriverDocuments.RemoveAt(0)
        Assert.True(clsDriver.UpdateDriver(typDriver, typConnection))

        ' This overload takes a WHERE clause string; the one on the next line takes the row ID,
        ' and both must return the same document.
        Dim typRead As cls_TMS_DriverDocument = clsDriverDocument.GetTMS_DriverDocument(" WHERE [DriverID] = " & typDriver.ID, typConnection)
        Assert.Equal("Medical", typRead.DisplayFileName)
        Assert.Equal(typRead.ID, clsDriverDocument.GetTMS_DriverDocument(typRead.ID, typConnection).ID)
        ' One row in the whole table shows the removed document was deleted, not kept alongside.
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [TMS_DriverDocument]").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APendingMailRunIsNumberedAndFoundByItsNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lRunTypeID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_RUN_TYPE", EnumEmailLogRunType.Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lPendingID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Pending, ManageParameters.ReturnTypes.NumField1)
        Dim typHeader As New cls_EmailLogHeader With {.RunningTypeID = lRunTypeID, .StatusID = lPendingID, .EmailAndExportType = EnumEmailAndExportType.Invoice}
        ' This first pending run in the fresh database receives the running number "EL0001", which
        ' the search below relies on.
        Assert.True(clsEmailLogHeader.InsertEmailLogHeaderForPending(typHeader, typConnection))
        ' lID starts at 0; GetDetails fills it from the running number, as the check that it
        ' equals the header's ID shows.
        Dim lID As Long, sRunningNo As String = "EL0001"

        ' The search is on the Code field and uses the running number to find the run.
        Assert.True(New clsEmailLogHeader().GetDetails(lID, sRunningNo, "", "", "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))

        Assert.Equal(typHeader.ID, lID)
        Dim typRead As cls_EmailLogHeader = clsEmailLogHeader.GetEmailLogHeader(lID, typConnection)
        Assert.Equal({lRunTypeID, lPendingID}, {typRead.RunningTypeID, typRead.StatusID})
        ' EmailAndExportType is compared as an integer, so the enum value goes through CInt.
        Assert.Equal(CInt(EnumEmailAndExportType.Invoice), typRead.EmailAndExportType)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
