''' <summary>
''' Services jobs on the stand-in database: a prospect converted to a customer, web users
''' and their password requests, the SMS log, the task scheduler's own rows and times, support notes' incidents, activity and
''' reminders, parameter lookups, update histories, a data-mapped file and an order's stock reallocation.
''' </summary>
Public Class ServicesSupportAndSchedulerTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>
    ''' Returns the first column of the first row. A query with no rows fails on the Rows(0) index
    ''' instead of returning Nothing.
    ''' </summary>
    Private Shared Function Scalar(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Object
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Return typConnection.dbcConnector.GetDataTable(sSQL, colParameters).Rows(0)(0)
    End Function

    <Fact>
    Public Sub AProspectIsConvertedToACustomerWithItsPhonesEmailsNotesAndQuotes()
        ' The prospect is saved through ServicesTests.ConnectWithoutGeocoding rather than a plain
        ' connection.
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        Dim typProspect As New cls_Prospect With {.ProspectNo = "P100", .ProspectName = "Newco Pty Ltd", .Priority = 3, .LastUpdated = Now,
                                                 .TelephoneNumbers = {New cls_Telephone With {.TelephoneNo = "02 9000 1000", .IsDefault = 1}},
                                                 .EmailAddresses = {New cls_Email With {.EmailAddress = "buyer@newco.test", .IsDefault = 1}}}
        ' The prospect's phone and email are saved with it and must move to the debtor on
        ' conversion.
        Assert.True(clsProspect.InsertProspect(typProspect, typConnection))
        ' A note and a quote tied to the prospect are left for the conversion to move over to the
        ' new customer.
        Add(typConnection, "INSERT INTO [CRM_Notes] ([ProspectID], [IsProspect], [DebtorID]) VALUES (@p0, 1, 0)", typProspect.ID)
        Add(typConnection, "INSERT INTO [SalesOrder_Quote] ([OrderNo], [ProspectID], [CustomerID]) VALUES ('Q-1', @p0, 0)", typProspect.ID)

        Dim lDebtorID As Long
        ' lDebtorID is passed by reference and comes back holding the new debtor's ID.
        Assert.True(clsProspect.ConvertProspectToDebtor(typProspect.ID, lDebtorID, False, typConnection))

        Dim typDebtor As cls_Debtor = clsDebtor.GetDebtor(lDebtorID, typConnection, True)
        Assert.Equal("P100", typDebtor.DebtorNo)
        Assert.Equal("Newco Pty Ltd", typDebtor.DebtorName)
        ' Phones and emails are copied under reference type 6, keyed by the new debtor ID.
        Assert.Equal("02 9000 1000", Scalar(typConnection, "SELECT [TelephoneNo] FROM [Telephone] WHERE [ReferenceType] = 6 AND [ReferenceID] = @p0", lDebtorID))
        Assert.Equal("buyer@newco.test", Scalar(typConnection, "SELECT [EmailAddress] FROM [Email] WHERE [ReferenceType] = 6 AND [ReferenceID] = @p0", lDebtorID))
        ' The note is flipped to IsProspect 0 and given the debtor ID, but it keeps its
        ' ProspectID.
        Assert.Equal(lDebtorID, CLng(Scalar(typConnection, "SELECT [DebtorID] FROM [CRM_Notes] WHERE [ProspectID] = @p0 AND [IsProspect] = 0", typProspect.ID)))
        ' The note's type becomes the CRM_NOTES_TYPE row whose NumField1 is the Debtor value.
        Assert.Equal(clsParamVar.GetID(typConnection, "CRM_NOTES_TYPE", CRM_NotesType.Debtor, ManageParameters.ReturnTypes.NumField1), CLng(Scalar(typConnection, "SELECT [NotesTypeID] FROM [CRM_Notes] WHERE [ProspectID] = @p0", typProspect.ID)))
        ' The quote loses its ProspectID, which becomes 0, and gains the debtor as CustomerID.
        Assert.Equal(lDebtorID, CLng(Scalar(typConnection, "SELECT [CustomerID] FROM [SalesOrder_Quote] WHERE [OrderNo] = 'Q-1' AND [ProspectID] = 0")))
        Dim typRead As cls_Prospect = clsProspect.GetProspect(typProspect.ID, typConnection)
        Assert.Equal(lDebtorID, typRead.DebtorID)
        ' The converted prospect stays on file, inactive and linked to its debtor.
        Assert.Equal(0, typRead.Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWebUserIsSavedWithItsEmailsAndConsignmentFieldsAndEdited()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typUser As New cls_WebUser With {.UserName = "acme.web", .Password = "secret", .DisplayName = "Acme web", .DebtorID = 4,
                                             .Email = {New cls_Email With {.EmailAddress = "web@acme.test", .IsDefault = 1}}}
        ' Consignment fields are added to the user's list, and InsertWebUser saves them along with
        ' the user.
        typUser.WebConsignmentField.Add(New cls_WebConsignmentField With {.ConsignmentFieldID = 3})
        Assert.True(clsWebUser.InsertWebUser(typUser, typConnection))

        Dim typRead As cls_WebUser = clsWebUser.GetWebUser(" WHERE [UserName] = 'acme.web'", typConnection)
        Assert.Equal({"web@acme.test"}, typRead.Email.Select(Function(x) x.EmailAddress).ToArray())
        Assert.Equal({3L}, typRead.WebConsignmentField.Select(Function(x) x.ConsignmentFieldID).ToArray())
        ' With ID 0, any user with the name counts. Given the user's own ID, that row is excluded,
        ' so the name is not a clash with itself.
        Assert.True(clsWebUser.IsExist_WebUser("acme.web", 0, typConnection))
        Assert.False(clsWebUser.IsExist_WebUser("acme.web", typRead.ID, typConnection))

        ' The edit replaces the consignment fields and keeps the address it changes on the same row.
        typRead.DisplayName = "Acme online"
        typRead.Email(0).EmailAddress = "online@acme.test"
        ' The new list replaces the old one outright; field 3 must not survive the update.
        typRead.WebConsignmentField = New List(Of cls_WebConsignmentField) From {New cls_WebConsignmentField With {.ConsignmentFieldID = 5}, New cls_WebConsignmentField With {.ConsignmentFieldID = 8}}
        Assert.True(clsWebUser.UpdateWebUser(typRead, typConnection))

        Dim typEdited As cls_WebUser = clsWebUser.GetWebUser(typRead.ID, typConnection)
        Assert.Equal("Acme online", typEdited.DisplayName)
        Assert.Equal({"online@acme.test"}, typEdited.Email.Select(Function(x) x.EmailAddress).ToArray())
        ' Saved fields may come back in any order, so they are sorted before comparing with 5 and
        ' 8.
        Assert.Equal({5L, 8L}, typEdited.WebConsignmentField.Select(Function(x) x.ConsignmentFieldID).OrderBy(Function(l) l).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWebUsersPasswordRequestIsRaisedRenewedAndClearedWithTheUser()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim gRequest As Guid = Guid.NewGuid()
        Dim typRequest As New cls_WebUserPasswordRequest With {.WebUserID = 7, .RequestID = gRequest, .RequestDateTime = #2026-05-01 10:00:00#}
        ' Save inserts this request, because it has no ID yet; the Insert below adds a second
        ' request for another user.
        Assert.True(clsWebUserPasswordRequest.SaveWebUserPasswordRequest(typRequest, typConnection))
        Assert.True(clsWebUserPasswordRequest.InsertWebUserPasswordRequest(New cls_WebUserPasswordRequest With {.WebUserID = 8, .RequestID = Guid.NewGuid(), .RequestDateTime = Now}, typConnection))

        ' Saving the same request again renews it in place.
        Dim typRead As cls_WebUserPasswordRequest = clsWebUserPasswordRequest.GetWebUserPasswordRequest(typRequest.ID, typConnection)
        Assert.Equal(gRequest, typRead.RequestID)
        typRead.RequestDateTime = #2026-05-02 11:30:00#
        ' The request now has an ID, so Save updates its time instead of adding a row, and the
        ' count stays at 2.
        Assert.True(clsWebUserPasswordRequest.SaveWebUserPasswordRequest(typRead, typConnection))
        Assert.Equal(#2026-05-02 11:30:00#, clsWebUserPasswordRequest.GetWebUserPasswordRequest(" WHERE [WebUserID] = 7", typConnection).RequestDateTime)
        Assert.Equal(2L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [WebUserPasswordRequest]")))

        ' Only user 7's requests are deleted, matched on the user's ID; user 8's request stays.
        Assert.True(clsWebUserPasswordRequest.DeleteWebUserPasswordRequests(New cls_WebUser With {.ID = 7}, typConnection))
        ' A missing row is read back as an object whose ID is 0, not as Nothing.
        Assert.Equal(0L, clsWebUserPasswordRequest.GetWebUserPasswordRequest(typRequest.ID, typConnection).ID)
        Assert.Equal(1L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [WebUserPasswordRequest]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnSmsLogEntryIsEditedWithItsLineAndDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Status IDs are the EMAILLOG_STATUS parameter rows whose NumField1 holds the enum value.
        Dim lPendingID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Pending, ManageParameters.ReturnTypes.NumField1)
        Dim lSentID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Complete, ManageParameters.ReturnTypes.NumField1)
        ' The log is created for document 42 of the customer-order type and is then found by that
        ' document ID.
        Assert.True(clsSMSLog.CreateSMSLog(EnumEmailAndExportType.CustomerOrder, 42, typConnection))
        Dim typLog As cls_SMSLog = clsSMSLog.GetSMSLog(" WHERE [DocumentID] = 42", typConnection)
        Assert.True(clsSMSLogLine.InsertSMSLogLine(New cls_SMSLogLine With {.SMSLogID = typLog.ID, .TelephoneNo = "0400 111 222", .StatusID = lPendingID, .AttemptNumber = 1}, typConnection))

        typLog.DocumentNo = "CO-42"
        typLog.Message = "Order CO-42 has shipped"
        typLog.StatusID = lSentID
        ' The header's document number, message and status are saved together.
        Assert.True(clsSMSLog.UpdateSMSLog(typLog, typConnection))
        Dim typLine As cls_SMSLogLine = clsSMSLogLine.GetSMSLogLine(" WHERE [SMSLogID] = " & typLog.ID, typConnection)
        typLine.StatusID = lSentID
        typLine.ExternalMessageID = "MSG-9"
        Assert.True(clsSMSLogLine.UpdateSMSLogLine(typLine, typConnection))

        Dim typRead As cls_SMSLog = clsSMSLog.GetSMSLog(typLog.ID, typConnection)
        Assert.Equal("Order CO-42 has shipped", typRead.Message)
        Assert.Equal(lSentID, typRead.StatusID)
        Assert.Equal("MSG-9", clsSMSLogLine.GetSMSLogLine(typLine.ID, typConnection).ExternalMessageID)
        ' A number is taken only by another line.
        Assert.True(clsSMSLogLine.IsExist_SMSLogLine("0400 111 222", typConnection))
        ' Passing the line's own ID excludes it, so its own number is not reported as taken.
        Assert.False(clsSMSLogLine.IsExist_SMSLogLine("0400 111 222", typConnection, typLine.ID))

        Assert.True(clsSMSLog.DeleteSMSLog(typRead, typConnection))
        ' After the delete, a read by the old ID gives an empty object with ID 0.
        Assert.Equal(0L, clsSMSLog.GetSMSLog(typLog.ID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheSchedulersPauseAndHeartbeatRowsAreKeptOnceAndUnfinishedRunsAreClosed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The heartbeat task is a TASKSCHEDULE parameter row, and AddHeartbeatTask links its
        ' schedule to this row's ID.
        Dim lHeartbeatTaskID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Active]) VALUES ('TASKSCHEDULE', 'TASK_SCHEDULER_HEARTBEAT', 'Heartbeat', 1)")
        Dim typRun As New cls_TaskSchedule(typConnection) With {.ScheduleName = "Nightly", .Description = "Nightly run", .Enabled = 1}
        Assert.True(clsTaskSchedule.InsertTaskSchedule(typRun, typConnection))
        ' A run that started but never recorded its end, under scheduler instance 1, is left for
        ' TidyUpEndTimes to close.
        Add(typConnection, "UPDATE [TaskSchedule] SET [DateLastRun] = @p0, [DateLastRunCompleted] = NULL, [SchedulerInstance] = 1 WHERE [ScheduleName] = 'Nightly'", #2026-05-01 02:00:00#)

        Assert.True(clsTaskSchedule.RequestPauseScheduler(typConnection))
        Assert.True(clsTaskSchedule.isPauseRequested(typConnection))
        ' Removing the request clears it, and a new request re-arms it; the count below shows the
        ' rows this leaves.
        Assert.True(clsTaskSchedule.RequestPauseScheduler_Remove(typConnection))
        Assert.False(clsTaskSchedule.isPauseRequested(typConnection))
        Assert.True(clsTaskSchedule.RequestPauseScheduler(typConnection))
        Assert.True(clsTaskSchedule.isPauseRequested(typConnection))
        ' The heartbeat row is added once, disabled, for the heartbeat task.
        Assert.True(clsTaskSchedule.AddHeartbeatTask(typConnection))
        ' A second call finds the heartbeat row already present and returns False instead of
        ' adding another.
        Assert.False(clsTaskSchedule.AddHeartbeatTask(typConnection))
        Dim lstHeartbeat As List(Of cls_TaskSchedule) = clsTaskSchedule.GetTaskSchedules(" WHERE [TaskType] = " & eTaskType.TaskSchedulerHeartBeat, typConnection)
        Assert.Equal(lHeartbeatTaskID, lstHeartbeat.Single().TaskID)
        Assert.Equal(0, CInt(lstHeartbeat.Single().Enabled))
        ' The heartbeat schedule is created under this fixed name.
        Assert.True(clsTaskSchedule.IsExist_TaskSchedule("Task Scheduler heartbeat", typConnection))

        ' Closing unfinished runs leaves the re-armed pause request open.
        Assert.True(clsTaskSchedule.TidyUpEndTimes(typConnection, 1))
        Assert.False(IsDBNull(Scalar(typConnection, "SELECT [DateLastRunCompleted] FROM [TaskSchedule] WHERE [ScheduleName] = 'Nightly'")))
        ' The pause row's completion stays NULL, so the pause request stays pending.
        Assert.True(IsDBNull(Scalar(typConnection, "SELECT [DateLastRunCompleted] FROM [TaskSchedule] WHERE [TaskType] = @p0", CInt(eTaskType.PauseTaskScheduler))))
        ' Requesting the pause twice, with a removal between, left a single pause row.
        Assert.Equal(1L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [TaskSchedule] WHERE [TaskType] = @p0", CInt(eTaskType.PauseTaskScheduler))))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASupportIncidentsDetailIsKeptWithItsNoteAndEditedWithIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typNote As New cls_Support_Notes With {.NoteDescription = "Damaged goods", .TxnDate = #2026-06-01#, .TxnTime = #2026-06-01 10:00:00#, .SupportLines = {}}
        ' The incident detail is saved with the note by InsertSupport_Notes, not by a separate
        ' call.
        typNote.IncidentDetail = New cls_SupportIncidentDetail With {.ProductID = 12, .BatchSerial = "B-77", .IncidentNumber = "INC-1", .Notes = "Crushed carton", .UseByDate = #2026-09-30#}
        Assert.True(clsSupport_Notes.InsertSupport_Notes(typNote, False, typConnection))

        Dim typRead As cls_Support_Notes = clsSupport_Notes.GetSupport_Notes(typNote.ID, typConnection)
        Assert.Equal("INC-1", typRead.IncidentDetail.IncidentNumber)
        Assert.Equal(#2026-09-30#, typRead.IncidentDetail.UseByDate)
        typRead.IncidentDetail.Notes = "Crushed carton, two units"
        ' The note update also saves changes made to its incident detail.
        Assert.True(clsSupport_Notes.UpdateSupport_Notes(typRead, False, False, New List(Of KeyValuePair(Of String, String)), typConnection))

        Dim typIncident As cls_SupportIncidentDetail = clsSupportIncidentDetail.GetSupportIncidentDetail(typRead.IncidentDetail.ID, typConnection)
        Assert.Equal("Crushed carton, two units", typIncident.Notes)
        ' The detail row keeps its link to the note it was saved with.
        Assert.Equal(typNote.ID, typIncident.SupportNotesID)
        ' One detail row after the edit: the update rewrote the detail instead of adding one.
        Assert.Equal(1L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [SupportIncidentDetail]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WorkOnASupportNoteIsOpenedAndClosedAsOneActivity()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Opening work on note 31 starts an activity row with no end; the note itself need not
        ' exist.
        Assert.True(clsSupport_Notes.OpenActivityHistory(31, typConnection))
        Dim typActivity As cls_SupportActivityHistory = clsSupportActivityHistory.GetSupportActivityHistory(" WHERE [SupportNoteID] = 31", typConnection)
        Assert.True(typActivity.ID > 0)
        ' The missing end time reads back as Date.MinValue.
        Assert.Equal(Date.MinValue, typActivity.EndDate)

        ' Closing stamps the end on the same row, so there is still one activity afterwards.
        Assert.True(clsSupport_Notes.CloseActivityHistory(typActivity, typConnection))
        Dim typClosed As cls_SupportActivityHistory = clsSupportActivityHistory.GetSupportActivityHistory(typActivity.ID, typConnection)
        Assert.True(typClosed.EndDate >= typClosed.StartDate)
        Assert.NotEqual(Date.MinValue, typClosed.EndDate)
        Assert.Equal(1L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [SupportActivityHistory]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASupportNotesRemindersAndHandOffsAreMarkedOnIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typNote As New cls_Support_Notes With {.NoteDescription = "Slow screens", .TxnDate = #2026-06-01#, .TxnTime = #2026-06-01 10:00:00#, .SupportLines = {}}
        Assert.True(clsSupport_Notes.InsertSupport_Notes(typNote, False, typConnection))
        ' The note number is "SN" followed by five digits, and the first note gets SN00001.
        Assert.Equal("SN00001", clsSupport_Notes.GetSupportNo(typNote.ID, typConnection))
        ' An ID with no note gives an empty string rather than an error.
        Assert.Equal("", clsSupport_Notes.GetSupportNo(typNote.ID + 1, typConnection))
        ' The next number comes from the statement the note's insert embeds.
        Assert.Equal("SN00002", Scalar(typConnection, clsSupport_Notes.GetSupport_NotesNo(typConnection)))

        Assert.True(clsSupport_Notes.UpdateSupportNotes_ReminderEmailSent(typNote.ID, typConnection))
        ' Each call adds one to the reminder count and stamps the last-sent time, so two calls
        ' give 2.
        Assert.True(clsSupport_Notes.UpdateSupportNotes_ReminderEmailSent(typNote.ID, typConnection))
        clsSupport_Notes.SetEmailedToLP(typNote.ID, typConnection)
        clsSupport_Notes.SetEmailedToJira(typNote.ID, typConnection)

        Dim rowNote As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [NumRemindersSent], [LastReminderSent], [EmailedToLP], [EmailedToTRL], [EmailedToJIRA] FROM [Support_Notes] WHERE [ID] = @p0", New Hashtable From {{"@p0", typNote.ID}}).Rows(0)
        Assert.Equal(2L, CLng(rowNote("NumRemindersSent")))
        Assert.False(IsDBNull(rowNote("LastReminderSent")))
        ' The two Set calls flag their own columns with 1, and EmailedToTRL, left untouched, stays
        ' 0.
        Assert.Equal({1L, 0L, 1L}, {CLng(rowNote("EmailedToLP")), CLng(rowNote("EmailedToTRL")), CLng(rowNote("EmailedToJIRA"))})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AParameterGroupsRowsAreLookedUpByFlagNumberAndCondition()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Three rows: ROAD is flagged and active, AIR is unflagged and active, and SEA is flagged
        ' but inactive.
        Dim lRoadID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1], [NumField1], [Active]) VALUES ('FREIGHT_TYPE', 'ROAD', 'Road', 1, 2.5, 1)")
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1], [NumField1], [Active]) VALUES ('FREIGHT_TYPE', 'AIR', 'Air', 0, 4, 1)")
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1], [NumField1], [Active]) VALUES ('FREIGHT_TYPE', 'SEA', 'Sea', 1, 9, 0)")

        ' A row can be found by its ID or by its Code, and the requested field comes back as a
        ' Boolean flag.
        Assert.True(clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.ID, lRoadID, ManageParameters.ReturnTypes.FlagField1))
        Assert.False(clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.Code, "AIR", ManageParameters.ReturnTypes.FlagField1))
        Assert.Equal(2.5D, clsParamVar.GetNumericValue(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.Code, "ROAD", ManageParameters.ReturnTypes.NumField1))
        ' With the two extra flags passed as False and True, the inactive SEA row yields 0 instead
        ' of its 9.
        Assert.Equal(0D, clsParamVar.GetNumericValue(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.Code, "SEA", ManageParameters.ReturnTypes.NumField1, False, True))
        ' The row filter leaves only AIR, with 4: SEA's 9 is excluded by Active = 1, and ROAD's
        ' 2.5 by the number.
        Assert.Equal(4D, clsParamVar.GetNumericValueByRowFilter(typConnection, "FREIGHT_TYPE", "NumField1 > 3 AND Active = 1", ManageParameters.ReturnTypes.NumField1))
        ' Lists by condition keep to the active rows; the grid view lists them all, by code.
        Assert.Equal({"ROAD"}, clsParamVar.GetParamList_Condition(typConnection, "FREIGHT_TYPE", "FlagField1 = 1").Select(Function(x) x.Code).ToArray())
        Assert.Equal({"AIR", "ROAD", "SEA"}, clsParamVar.GetParamDataView(typConnection, "FREIGHT_TYPE", False, True).Cast(Of DataRowView).Select(Function(r) r("Code").ToString).ToArray())
        ' With these flags only the active rows come back, AIR and ROAD, in code order.
        Assert.Equal({"AIR", "ROAD"}, clsParamVar.GetDataset(typConnection, "FREIGHT_TYPE", True, True).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Code").ToString).ToArray())
        ' A lookup by code still finds the inactive SEA row.
        Assert.Equal("Sea", clsParamVar.GetDataset(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.Code, "SEA").Tables(0).Rows(0)("Description").ToString)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARecordsUpdateHistoryFollowsItToItsNewID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The user row gives the stamps a real user ID.
        Dim lUserID As Long = Add(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')")
        Dim objLog As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QC_IntervalHeader, typConnection)
        Dim objOtherLog As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QA_AnswersHeader, typConnection)
        ' Each stamp is given an explicit user and time, so the latest entry can be checked by its
        ' date.
        Assert.True(objLog.StampUserUpdate(eUserUpdateType.Created, 42, 0, lUserID, #2026-03-01 08:00#))
        Assert.True(objLog.StampUserUpdate(eUserUpdateType.UpdateSaved, 42, 0, lUserID, #2026-03-02 09:00#))
        ' The same reference ID 42 under another reference type must not move.
        Assert.True(objOtherLog.StampUserUpdate(eUserUpdateType.Created, 42, 0, lUserID, #2026-03-01 08:00#))

        ' Only this reference type's entries move to the new ID.
        Assert.True(objLog.ReplaceIDValues(New Hashtable From {{42L, 205L}}))
        ' No entry of this type is left at 42. The type ID is taken from the moved Created entry,
        ' and a missing row reads back with ID 0.
        Assert.Equal(0L, objLog.GetUserUpdateLog(" WHERE [ReferenceID] = 42 AND [ReferenceTypeID] = " & objLog.GetRecentLogEntry(205, eUserUpdateType.Created).ReferenceTypeID).ID)
        ' The most recent entry at 205 is the UpdateSaved one, so both of this type's stamps
        ' moved.
        Assert.Equal(#2026-03-02 09:00#, objLog.GetUserUpdateLog(" WHERE [ReferenceID] = 205 ORDER BY [UpdateDate] DESC").UpdateDate)
        ' The other type's Created entry stays at 42.
        Assert.Equal(#2026-03-01 08:00#, objOtherLog.GetRecentLogEntry(42, eUserUpdateType.Created).UpdateDate)
        ' Three rows in all: the entries were moved, not copied.
        Assert.Equal(3L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [UserUpdateLog]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnIncomingCsvFileIsMappedIntoOrdersFiledAndWrittenOutAsCsv()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector
        Dim lCsv As Long = DataMapTests.AddParam(typConnection, "ICSDataMap_FileType", "CSV", "", "")
        Dim lXml As Long = DataMapTests.AddParam(typConnection, "ICSDataMap_FileType", "XML", "", "")
        ' The headings parameter's NumField1 of 1 marks files whose first line holds column names.
        Dim lHeadings As Long = DataMapTests.AddParam(typConnection, "ICSDataMap_Headings", "YES", ", [NumField1]", ", 1")
        Dim sSourceXsd As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema id=""SourceDataSet"" xmlns="""" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata"">" &
            "<xs:element name=""SourceDataSet"" msdata:IsDataSet=""true""><xs:complexType><xs:choice minOccurs=""0"" maxOccurs=""unbounded""><xs:element name=""Orders""><xs:complexType><xs:sequence>" &
            String.Concat({"OrderNo", "Customer", "Branch", "Rush", "Product", "Qty"}.Select(Function(x) "<xs:element name=""" & x & """ type=""xs:string"" minOccurs=""0"" />")) &
            "</xs:sequence></xs:complexType></xs:element></xs:choice></xs:complexType></xs:element></xs:schema>"
        ' The input schema reads CSV with headings, keys on Orders.OrderNo, describes the source
        ' columns with the XSD above and splits fields on commas.
        Dim lSchemaIn As Long = DataMapTests.AddParam(typConnection, "ICSDataMap_Schema", "ORDERS_CSV", ", [NumField1], [NumField2], [TextField1], [TextField2], [TextField3]",
                                                      ", " & lCsv & ", " & lHeadings & ", 'Orders.OrderNo', " & dbc.Str2SQL(sSourceXsd) & ", ','")
        ' The output schema describes Order and Line tables and keys them on Order.OrderNo.
        Dim lSchemaOut As Long = DataMapTests.AddParam(typConnection, "ICSDataMap_Schema", "ORDERS_XSD", ", [NumField1], [TextField1], [TextField2], [TextField3], [TextField4]",
                                                       ", " & lXml & ", 'Order.OrderNo', " & dbc.Str2SQL(DataMapTests.OrdersXsd) & ", ',', ''")
        Dim sMapping As String = String.Join(vbCrLf, {"Order.OrderNo = Orders.OrderNo", "Order.Customer = Orders.Customer", "Line.LineNo = @Count(Orders.OrderNo)", "Line.Product = Orders.Product", "Line.Qty = @GetNumber(Orders.Qty)"})
        ' The selection ties the file type to the output and input schemas and carries the mapping
        ' text.
        DataMapTests.AddParam(typConnection, "ICSDataMap_Select", "ORDERS_IN", ", [NumField1], [NumField2], [NumField3], [TextField1], [TextField2], [FlagField1]",
                              ", " & lCsv & ", " & lSchemaOut & ", " & lSchemaIn & ", '', " & dbc.Str2SQL(sMapping) & ", 1")
        ' A fresh folder under the temp path keeps each run's files apart; it is deleted at the
        ' end.
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "DataMapFile-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Dim sIncoming As String = sRoot & "in" & Path.DirectorySeparatorChar, sProcessing As String = sRoot & "work" & Path.DirectorySeparatorChar
        Dim sSaved As String = sRoot & "done" & Path.DirectorySeparatorChar, sError As String = sRoot & "error" & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sIncoming)
        ' Two rows for SO1 and one for SO2 make two orders with three lines in all.
        File.WriteAllLines(sIncoming & "orders.csv", {"OrderNo,Customer,Branch,Rush,Product,Qty", "SO1,ACME,North,1,ABC-1,2", "SO1,ACME,North,1,DEF-2,3.5", "SO2,BOLT,South,0,ABC-9,1"})

        Dim clsMap As New cls_DataMap
        Dim typDefinition As clsDataMapDefinition = clsMap.GetDataMapDefinition("ORDERS_IN", typConnection)
        Dim bFileOK As Boolean
        Dim lstErrors As New List(Of clsResult)
        Dim dsSource As DataSet = Nothing
        ' The file is processed from the incoming folder; dsSource is passed by reference and
        ' returns the source data, which the save below reuses.
        Dim dsOrders As DataSet = clsMap.SourceFileToMappedDataset(typConnection, New FileInfo(sIncoming & "orders.csv"), bFileOK, "", "", sProcessing, sIncoming, sError, lstErrors,
                                                                   typDefinition, Nothing, sSaved, dsSource, False)

        Assert.True(bFileOK, String.Join("; ", lstErrors.Select(Function(x) x.Message)))
        Assert.Equal({"SO1 ACME", "SO2 BOLT"}, dsOrders.Tables("Order").Rows.Cast(Of DataRow).Select(Function(r) r("OrderNo") & " " & r("Customer")).ToArray())
        Assert.Equal(3, dsOrders.Tables("Line").Rows.Count)
        ' Once mapped, the file is moved from the incoming folder to the saved folder.
        Assert.True(File.Exists(sSaved & "orders.csv"))
        Assert.False(File.Exists(sIncoming & "orders.csv"))
        ' Written out, each order is followed by its lines.
        Dim sOut As String = sSaved & "orders.csv"
        ' A file of that name already exists, so the save picks orders1.csv and writes the new
        ' path back into sOut.
        Assert.True(clsMap.SaveDatasetAsFile(typConnection, typDefinition, dsOrders, dsSource, sOut, "CSV"))
        Assert.Equal(sSaved & "orders1.csv", sOut)
        ' Both tables' headings come first, then each order followed by its lines. Every value is
        ' quoted, and Urgent and OrderDate are empty because the mapping does not fill them.
        Assert.Equal({"OrderNo,Customer,Urgent,OrderDate", "LineNo,Product,Qty", """SO1"",""ACME"","""",""""", """1"",""ABC-1"",""2""", """2"",""DEF-2"",""3.5""", """SO2"",""BOLT"","""",""""", """1"",""ABC-9"",""1"""},
                     File.ReadAllLines(sOut))
        Directory.Delete(sRoot, True)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnOrderMarkedForReallocationHasItsStockReallocatedOnce()
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        CustomerOrderTests.AddStockRow(typConnection)
        Dim typOrder As cls_CustomerOrder = CustomerOrderTests.NewCustomerOrder(CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), CustomerOrderTests.AddCartonUOM(typConnection))
        ' With no stock in place, the order is saved with nothing allocated.
        Assert.Equal("CO000001", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))
        Assert.Equal(0D, CDec(Scalar(typConnection, "SELECT [SOHQtyAllocated] FROM [CustomerOrderLine] WHERE [CustomerOrderID] = @p0", typOrder.ID)))
        ' Stock arrives in a pickable bin and the order is marked for reallocation.
        Dim lBinID As Long = Add(typConnection, "INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description], [Active]) VALUES (4, 'A-01', 'Aisle A', 1)")
        ' 500 units of product 31 for principal 3 land in an active bin of warehouse 4.
        Add(typConnection, "INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [SOHQty], [GradeID]) VALUES (3, 31, 4, @p0, 500, 0)", lBinID)
        ' Setting the flag directly is what queues the order for ProcessReAllocateReservations.
        Add(typConnection, "UPDATE [CustomerOrder] SET [NeedsReAllocationFlag] = 1 WHERE [ID] = @p0", typOrder.ID)

        Dim lstRePrice As New List(Of cls_ServerQueue)
        ' lstRePrice collects any orders that need repricing; it must stay empty here.
        Assert.True(clsServerQueue.ProcessReAllocateReservations(New cls_ServerQueue, typConnection, lstRePrice))

        ' The flag is cleared once the order is reallocated, so a later run skips it.
        Assert.Equal(0L, CLng(Scalar(typConnection, "SELECT [NeedsReAllocationFlag] FROM [CustomerOrder] WHERE [ID] = @p0", typOrder.ID)))
        ' The line now holds 60 allocated from the new stock.
        Assert.Equal(60D, CDec(Scalar(typConnection, "SELECT [SOHQtyAllocated] FROM [CustomerOrderLine] WHERE [CustomerOrderID] = @p0", typOrder.ID)))
        Assert.Empty(lstRePrice)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TimesTypedIntoAScheduleAreReadLeniently()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A lone digit after the separator is read as tens of minutes: "9.3" gives 9:30, and
        ' "10:30:5" gives 10:30:50.
        Assert.Equal(#9:30:00 AM#.TimeOfDay, clsTaskSchedule.TimeToDate(typConnection, "9.3").TimeOfDay)
        Assert.Equal(#7:00:00 AM#.TimeOfDay, clsTaskSchedule.TimeToDate(typConnection, "7").TimeOfDay)
        Assert.Equal(#10:30:50 AM#.TimeOfDay, clsTaskSchedule.TimeToDate(typConnection, "10:30:5").TimeOfDay)
        Assert.Equal("07:00", clsTaskSchedule.StringToTime(typConnection, "7"))
        ' "14.5" is read as 14:50, and a bare hour such as "7" is written as "07:00".
        Assert.Equal("14:50", clsTaskSchedule.StringToTime(typConnection, "14.5"))
        ' Midnight comes back as an empty string, which is how no time is shown.
        Assert.Equal("", clsTaskSchedule.StringToTime(typConnection, "0:00"))

        ' A day-time line gives its window on the day asked for.
        Dim typLine As New cls_TaskScheduleDayTime With {.TimeFrom = "08:15", .TimeTo = "17:45"}
        ' Each time of the line is placed on the date asked for.
        Assert.Equal(#2026-06-03 08:15:00#, typLine.GetTimeFromAsDate(typConnection, #2026-06-03#))
        Assert.Equal(#2026-06-03 17:45:00#, typLine.GetTimeToAsDate(typConnection, #2026-06-03#))
        Assert.Equal({8, 15, 17, 45}, {typLine.GetTimeFromHours(typConnection), typLine.GetTimeFromMinutes(typConnection), typLine.GetTimeToHours(typConnection), typLine.GetTimeToMinutes(typConnection)})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AScheduleIsNamedAfterItsTaskDescribedAndItsSettingsReadByKey()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEmailToID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Active]) VALUES ('TASKSCHEDULECONFIG', 'EMAIL_TO', 'Send the report to', 1)")
        Dim typSchedule As New cls_TaskSchedule(typConnection) With {.TaskName = "Stock report", .Description = "Stock report"}
        ' The schedule name is the task name, a space and the site name.
        Assert.Equal("Stock report Sydney", typSchedule.BuildScheduleName("Sydney"))
        typSchedule.TaskFrequency.ScheduleType = eTaskScheduleType.IntervalSeconds
        typSchedule.TaskFrequency.Seconds = 600
        ' The setting points to the EMAIL_TO parameter row, whose Code becomes the key that
        ' GetConfigValue looks up.
        typSchedule.TaskScheduleConfig.Add(New cls_TaskScheduleConfig With {.TaskConfigID = lEmailToID, .ConfigValue = "stock@example.test"})
        Assert.True(clsTaskSchedule.SaveTaskSchedule(typSchedule, typConnection, False))

        Dim typRead As cls_TaskSchedule = clsTaskSchedule.GetTaskSchedules(" WHERE [ScheduleName] = 'Stock report Sydney'", typConnection, True).Single()
        ' The key matches regardless of case, and a key that is not set gives an empty string.
        Assert.Equal("stock@example.test", typRead.GetConfigValue("email_to"))
        Assert.Equal("", typRead.GetConfigValue("FOLDER"))
        Assert.Equal("Schedule enabled", typRead.DescribeEnabled())
        Assert.StartsWith("Executes task every 600 seconds", typRead.DescribePrecis())
        typRead.Enabled = DBConnector.YesNoType.No
        ' A disabled schedule hides its frequency unless DescribePrecis is passed True.
        Assert.Equal("Schedule not enabled", typRead.DescribePrecis())
        Assert.StartsWith("Executes task every 600 seconds", typRead.DescribePrecis(True))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GeneralTaskSettingsAreKeptAsATemplateAndOfferedBesideASchedulesOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEmailToID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Active]) VALUES ('TASKSCHEDULECONFIG', 'EMAIL_TO', 'Send to', 1)")
        Dim lFolderID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Active]) VALUES ('TASKSCHEDULECONFIG', 'FOLDER', 'Folder', 1)")
        ' Template lines are marked Template = Yes and are saved under schedule ID 0.
        Dim Template = Function(sValue As String) New List(Of cls_TaskScheduleConfig) From {New cls_TaskScheduleConfig With {.TaskConfigID = lEmailToID, .ConfigValue = sValue, .Template = DBConnector.YesNoType.Yes}}
        ' ID 0 saves the lines as the general template rather than a schedule's settings.
        Assert.True(clsTaskScheduleConfig.SaveTaskScheduleConfig(Template("ops@example.test"), 0, typConnection))
        ' Saving the template again replaces it.
        Assert.True(clsTaskScheduleConfig.SaveTaskScheduleConfig(Template("night@example.test"), 0, typConnection))
        Assert.True(clsTaskScheduleConfig.SaveTaskScheduleConfig(New List(Of cls_TaskScheduleConfig) From {New cls_TaskScheduleConfig With {.TaskConfigID = lFolderID, .ConfigValue = "/data/out"}}, 5, typConnection))

        ' Without the extra flag, only schedule 5's own lines are listed.
        Assert.Equal({"FOLDER=/data/out"}, clsTaskScheduleConfig.GetTaskScheduleConfig_Lines(5, typConnection).Select(Function(x) x._ConfigKey & "=" & x.ConfigValue).ToArray())
        ' With True, the template's EMAIL_TO is offered beside schedule 5's FOLDER line.
        Dim lstLines As List(Of cls_TaskScheduleConfig) = clsTaskScheduleConfig.GetTaskScheduleConfig_Lines(5, typConnection, True)
        Assert.Equal({"EMAIL_TO=night@example.test", "FOLDER=/data/out"}, lstLines.Select(Function(x) x._ConfigKey & "=" & x.ConfigValue).OrderBy(Function(x) x).ToArray())
        ' The data view also lists only the schedule's own lines.
        Assert.Equal({"FOLDER"}, clsTaskScheduleConfig.GetTaskScheduleConfig_DataView(5, typConnection).Cast(Of DataRowView).Select(Function(r) r("ConfigKey").ToString).ToArray())
        ' A value given for a key already listed replaces that line's value.
        Assert.True(clsTaskScheduleConfig.MergeOrAdd(lstLines, New cls_TaskScheduleConfig With {._ConfigKey = "folder", .ConfigValue = "/data/in"}, typConnection))
        Assert.Equal(2, lstLines.Count)
        Dim typFolder As cls_TaskScheduleConfig = lstLines.Single(Function(x) x._ConfigKey = "FOLDER")
        Assert.Equal("/data/in", typFolder.ConfigValue)
        Assert.True(clsTaskScheduleConfig.UpdateTaskScheduleConfig(typFolder, typConnection))
        Assert.Equal("/data/in", clsTaskScheduleConfig.GetTaskScheduleConfig(typFolder.ID, typConnection).ConfigValue)
        ' A line inserted directly for schedule 6 adds the third row: one template line and one
        ' line each for schedules 5 and 6.
        Assert.True(clsTaskScheduleConfig.InsertTaskScheduleConfig(New cls_TaskScheduleConfig With {.TaskScheduleID = 6, .TaskConfigID = lFolderID, .ConfigValue = "/data/six"}, typConnection))
        Assert.Equal("/data/six", clsTaskScheduleConfig.GetTaskScheduleConfig(" WHERE [TaskScheduleID] = 6", typConnection).ConfigValue)
        Assert.Equal(3L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [TaskScheduleConfig]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASupportNoteIsReadyToInvoiceOnlyWhenLiveNotYetBilledAndDescribed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Either description is enough: here only the first one is filled in, and in the next call
        ' only the second.
        Assert.True(clsSupport_Notes.Validate_MakeReadyInvoice("Printer repair", "", ICS_Enums.eSupportStatus.Completed, ICS_Enums.eSupportFinancialStatus.Priced, typConnection))
        Assert.True(clsSupport_Notes.Validate_MakeReadyInvoice("", "New report", ICS_Enums.eSupportStatus.Scheduled, ICS_Enums.eSupportFinancialStatus.Entered, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' Each refusal tells the user why.
        Assert.False(clsSupport_Notes.Validate_MakeReadyInvoice("Printer repair", "", ICS_Enums.eSupportStatus.OnHold, ICS_Enums.eSupportFinancialStatus.Priced, typConnection))
        ' A note already invoiced is refused, just like one on hold, or one with both descriptions
        ' empty.
        Assert.False(clsSupport_Notes.Validate_MakeReadyInvoice("Printer repair", "", ICS_Enums.eSupportStatus.Completed, ICS_Enums.eSupportFinancialStatus.Invoiced_Completed, typConnection))
        Assert.False(clsSupport_Notes.Validate_MakeReadyInvoice("", "", ICS_Enums.eSupportStatus.Completed, ICS_Enums.eSupportFinancialStatus.Priced, typConnection))
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory()
        ' Each of the three refusals leaves its own message key in the history, and all three must
        ' appear.
        Assert.Equal({"clsSupportNote_1", "clsSupportNote_2", "clsSupportNote_3"}, {"clsSupportNote_1", "clsSupportNote_2", "clsSupportNote_3"}.Where(Function(x) sHistory.Contains(x)).ToArray())
    End Sub

    <Fact>
    Public Sub AMailingTypeHasAnSmsOnlyWhileItHoldsAnActiveTemplate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The template's TemplateForID is the EXPORT_MAILING_TYPE row whose NumField1 holds the
        ' customer-order value.
        Dim lTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.CustomerOrder, ManageParameters.ReturnTypes.NumField1)
        ' Before any template is added, the customer-order type has no SMS.
        Assert.False(clsSMSTemplate.IsExist_SMSTemplate(EnumEmailAndExportType.CustomerOrder, typConnection))
        Assert.True(clsSMSTemplate.InsertSMSTemplate(New cls_SMSTemplate With {.TemplateName = "Shipped", .TemplateForID = lTypeID, .Message = "Shipped"}, typConnection))
        Dim typTemplate As cls_SMSTemplate = clsSMSTemplate.GetSMSTemplate(" WHERE [TemplateName] = 'Shipped'", typConnection)

        Assert.True(clsSMSTemplate.IsExist_SMSTemplate(EnumEmailAndExportType.CustomerOrder, typConnection))
        ' A name is taken only by another template.
        Assert.True(clsSMSTemplate.IsExist_SMSTemplate("Shipped", typConnection))
        ' Excluding the template's own ID leaves no other template with the name.
        Assert.False(clsSMSTemplate.IsExist_SMSTemplate("Shipped", typConnection, typTemplate.ID))
        typTemplate.Active = DBConnector.YesNoType.No
        Assert.True(clsSMSTemplate.UpdateSMSTemplate(typTemplate, typConnection))
        ' Once its only template is inactive, the type no longer counts as having an SMS.
        Assert.False(clsSMSTemplate.IsExist_SMSTemplate(EnumEmailAndExportType.CustomerOrder, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
