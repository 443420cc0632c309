''' <summary>
''' Further services jobs on the stand-in database (round 5, services-b): a prospect converted to a customer, web users
''' and their password requests, the SMS log, the task scheduler's own rows, and support notes' incidents and activity.
''' </summary>
Public Class ServicesFurtherJobsTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    Private Shared Function Scalar(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Object
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Return typConnection.dbcConnector.GetDataTable(sSQL, colParameters).Rows(0)(0)
    End Function

    <Fact>
    Public Sub AProspectIsConvertedToACustomerWithItsPhonesEmailsNotesAndQuotes()
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        Dim typProspect As New cls_Prospect With {.ProspectNo = "P100", .ProspectName = "Newco Pty Ltd", .Priority = 3, .LastUpdated = Now,
                                                 .TelephoneNumbers = {New cls_Telephone With {.TelephoneNo = "02 9000 1000", .IsDefault = 1}},
                                                 .EmailAddresses = {New cls_Email With {.EmailAddress = "buyer@newco.test", .IsDefault = 1}}}
        Assert.True(clsProspect.InsertProspect(typProspect, typConnection))
        Add(typConnection, "INSERT INTO [CRM_Notes] ([ProspectID], [IsProspect], [DebtorID]) VALUES (@p0, 1, 0)", typProspect.ID)
        Add(typConnection, "INSERT INTO [SalesOrder_Quote] ([OrderNo], [ProspectID], [CustomerID]) VALUES ('Q-1', @p0, 0)", typProspect.ID)

        Dim lDebtorID As Long
        Assert.True(clsProspect.ConvertProspectToDebtor(typProspect.ID, lDebtorID, False, typConnection))

        Dim typDebtor As cls_Debtor = clsDebtor.GetDebtor(lDebtorID, typConnection, True)
        Assert.Equal("P100", typDebtor.DebtorNo)
        Assert.Equal("Newco Pty Ltd", typDebtor.DebtorName)
        Assert.Equal("02 9000 1000", Scalar(typConnection, "SELECT [TelephoneNo] FROM [Telephone] WHERE [ReferenceType] = 6 AND [ReferenceID] = @p0", lDebtorID))
        Assert.Equal("buyer@newco.test", Scalar(typConnection, "SELECT [EmailAddress] FROM [Email] WHERE [ReferenceType] = 6 AND [ReferenceID] = @p0", lDebtorID))
        Assert.Equal(lDebtorID, CLng(Scalar(typConnection, "SELECT [DebtorID] FROM [CRM_Notes] WHERE [ProspectID] = @p0 AND [IsProspect] = 0", typProspect.ID)))
        Assert.Equal(lDebtorID, CLng(Scalar(typConnection, "SELECT [CustomerID] FROM [SalesOrder_Quote] WHERE [OrderNo] = 'Q-1' AND [ProspectID] = 0")))
        Dim typRead As cls_Prospect = clsProspect.GetProspect(typProspect.ID, typConnection)
        Assert.Equal(lDebtorID, typRead.DebtorID)
        Assert.Equal(0, typRead.Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWebUserIsSavedWithItsEmailsAndConsignmentFieldsAndEdited()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typUser As New cls_WebUser With {.UserName = "acme.web", .Password = "secret", .DisplayName = "Acme web", .DebtorID = 4,
                                             .Email = {New cls_Email With {.EmailAddress = "web@acme.test", .IsDefault = 1}}}
        typUser.WebConsignmentField.Add(New cls_WebConsignmentField With {.ConsignmentFieldID = 3})
        Assert.True(clsWebUser.InsertWebUser(typUser, typConnection))

        Dim typRead As cls_WebUser = clsWebUser.GetWebUser(" WHERE [UserName] = 'acme.web'", typConnection)
        Assert.Equal({"web@acme.test"}, typRead.Email.Select(Function(x) x.EmailAddress).ToArray())
        Assert.Equal({3L}, typRead.WebConsignmentField.Select(Function(x) x.ConsignmentFieldID).ToArray())
        Assert.True(clsWebUser.IsExist_WebUser("acme.web", 0, typConnection))
        Assert.False(clsWebUser.IsExist_WebUser("acme.web", typRead.ID, typConnection))

        ' The edit replaces the consignment fields and keeps the address it changes on the same row.
        typRead.DisplayName = "Acme online"
        typRead.Email(0).EmailAddress = "online@acme.test"
        typRead.WebConsignmentField = New List(Of cls_WebConsignmentField) From {New cls_WebConsignmentField With {.ConsignmentFieldID = 5}, New cls_WebConsignmentField With {.ConsignmentFieldID = 8}}
        Assert.True(clsWebUser.UpdateWebUser(typRead, typConnection))

        Dim typEdited As cls_WebUser = clsWebUser.GetWebUser(typRead.ID, typConnection)
        Assert.Equal("Acme online", typEdited.DisplayName)
        Assert.Equal({"online@acme.test"}, typEdited.Email.Select(Function(x) x.EmailAddress).ToArray())
        Assert.Equal({5L, 8L}, typEdited.WebConsignmentField.Select(Function(x) x.ConsignmentFieldID).OrderBy(Function(l) l).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWebUsersPasswordRequestIsRaisedRenewedAndClearedWithTheUser()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim gRequest As Guid = Guid.NewGuid()
        Dim typRequest As New cls_WebUserPasswordRequest With {.WebUserID = 7, .RequestID = gRequest, .RequestDateTime = #2026-05-01 10:00:00#}
        Assert.True(clsWebUserPasswordRequest.SaveWebUserPasswordRequest(typRequest, typConnection))
        Assert.True(clsWebUserPasswordRequest.InsertWebUserPasswordRequest(New cls_WebUserPasswordRequest With {.WebUserID = 8, .RequestID = Guid.NewGuid(), .RequestDateTime = Now}, typConnection))

        ' Saving the same request again renews it in place.
        Dim typRead As cls_WebUserPasswordRequest = clsWebUserPasswordRequest.GetWebUserPasswordRequest(typRequest.ID, typConnection)
        Assert.Equal(gRequest, typRead.RequestID)
        typRead.RequestDateTime = #2026-05-02 11:30:00#
        Assert.True(clsWebUserPasswordRequest.SaveWebUserPasswordRequest(typRead, typConnection))
        Assert.Equal(#2026-05-02 11:30:00#, clsWebUserPasswordRequest.GetWebUserPasswordRequest(" WHERE [WebUserID] = 7", typConnection).RequestDateTime)
        Assert.Equal(2L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [WebUserPasswordRequest]")))

        Assert.True(clsWebUserPasswordRequest.DeleteWebUserPasswordRequests(New cls_WebUser With {.ID = 7}, typConnection))
        Assert.Equal(0L, clsWebUserPasswordRequest.GetWebUserPasswordRequest(typRequest.ID, typConnection).ID)
        Assert.Equal(1L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [WebUserPasswordRequest]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnSmsLogEntryIsEditedWithItsLineAndDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPendingID As Long = EmailJobsTests.AddEnumParam(typConnection, "EMAILLOG_STATUS", "PENDING", EnumEmailLogStatus.Pending)
        Dim lSentID As Long = EmailJobsTests.AddEnumParam(typConnection, "EMAILLOG_STATUS", "COMPLETE", EnumEmailLogStatus.Complete)
        EmailJobsTests.AddEnumParam(typConnection, "EXPORT_MAILING_TYPE", "ORDER", EnumEmailAndExportType.CustomerOrder)
        Assert.True(clsSMSLog.CreateSMSLog(EnumEmailAndExportType.CustomerOrder, 42, typConnection))
        Dim typLog As cls_SMSLog = clsSMSLog.GetSMSLog(" WHERE [DocumentID] = 42", typConnection)
        Assert.True(clsSMSLogLine.InsertSMSLogLine(New cls_SMSLogLine With {.SMSLogID = typLog.ID, .TelephoneNo = "0400 111 222", .StatusID = lPendingID, .AttemptNumber = 1}, typConnection))

        typLog.DocumentNo = "CO-42"
        typLog.Message = "Order CO-42 has shipped"
        typLog.StatusID = lSentID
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
        Assert.False(clsSMSLogLine.IsExist_SMSLogLine("0400 111 222", typConnection, typLine.ID))

        Assert.True(clsSMSLog.DeleteSMSLog(typRead, typConnection))
        Assert.Equal(0L, clsSMSLog.GetSMSLog(typLog.ID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheSchedulersPauseAndHeartbeatRowsAreKeptOnceAndUnfinishedRunsAreClosed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lHeartbeatTaskID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Active]) VALUES ('TASKSCHEDULE', 'TASK_SCHEDULER_HEARTBEAT', 'Heartbeat', 1)")
        Dim typRun As New cls_TaskSchedule(typConnection) With {.ScheduleName = "Nightly", .Description = "Nightly run", .Enabled = 1}
        Assert.True(clsTaskSchedule.InsertTaskSchedule(typRun, typConnection))
        Add(typConnection, "UPDATE [TaskSchedule] SET [DateLastRun] = @p0, [DateLastRunCompleted] = NULL, [SchedulerInstance] = 1 WHERE [ScheduleName] = 'Nightly'", #2026-05-01 02:00:00#)

        Assert.True(clsTaskSchedule.RequestPauseScheduler(typConnection))
        Assert.True(clsTaskSchedule.isPauseRequested(typConnection))
        Assert.True(clsTaskSchedule.RequestPauseScheduler_Remove(typConnection))
        Assert.False(clsTaskSchedule.isPauseRequested(typConnection))
        Assert.True(clsTaskSchedule.RequestPauseScheduler(typConnection))
        Assert.True(clsTaskSchedule.isPauseRequested(typConnection))
        ' The heartbeat row is added once, disabled, for the heartbeat task.
        Assert.True(clsTaskSchedule.AddHeartbeatTask(typConnection))
        Assert.False(clsTaskSchedule.AddHeartbeatTask(typConnection))
        Dim lstHeartbeat As List(Of cls_TaskSchedule) = clsTaskSchedule.GetTaskSchedules(" WHERE [TaskType] = " & eTaskType.TaskSchedulerHeartBeat, typConnection)
        Assert.Equal(lHeartbeatTaskID, lstHeartbeat.Single().TaskID)
        Assert.Equal(0, CInt(lstHeartbeat.Single().Enabled))
        Assert.True(clsTaskSchedule.IsExist_TaskSchedule("Task Scheduler heartbeat", typConnection))

        ' Closing unfinished runs leaves the re-armed pause request open.
        Assert.True(clsTaskSchedule.TidyUpEndTimes(typConnection, 1))
        Assert.False(IsDBNull(Scalar(typConnection, "SELECT [DateLastRunCompleted] FROM [TaskSchedule] WHERE [ScheduleName] = 'Nightly'")))
        Assert.True(IsDBNull(Scalar(typConnection, "SELECT [DateLastRunCompleted] FROM [TaskSchedule] WHERE [TaskType] = @p0", CInt(eTaskType.PauseTaskScheduler))))
        Assert.Equal(1L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [TaskSchedule] WHERE [TaskType] = @p0", CInt(eTaskType.PauseTaskScheduler))))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASupportIncidentsDetailIsKeptWithItsNoteAndEditedWithIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [TextField2], [TextField3], [NumField1], [NumField2], [Active]) VALUES ('AUTO_NUMBER', 'SUPPORT_NOTES', 'Support notes', 'Support_Notes', 'TxnNo', 'SN', 5, 1, 1)")
        Dim typNote As New cls_Support_Notes With {.NoteDescription = "Damaged goods", .TxnDate = #2026-06-01#, .TxnTime = #2026-06-01 10:00:00#, .SupportLines = {}}
        typNote.IncidentDetail = New cls_SupportIncidentDetail With {.ProductID = 12, .BatchSerial = "B-77", .IncidentNumber = "INC-1", .Notes = "Crushed carton", .UseByDate = #2026-09-30#}
        Assert.True(clsSupport_Notes.InsertSupport_Notes(typNote, False, typConnection))

        Dim typRead As cls_Support_Notes = clsSupport_Notes.GetSupport_Notes(typNote.ID, typConnection)
        Assert.Equal("INC-1", typRead.IncidentDetail.IncidentNumber)
        Assert.Equal(#2026-09-30#, typRead.IncidentDetail.UseByDate)
        typRead.IncidentDetail.Notes = "Crushed carton, two units"
        Assert.True(clsSupport_Notes.UpdateSupport_Notes(typRead, False, False, New List(Of KeyValuePair(Of String, String)), typConnection))

        Dim typIncident As cls_SupportIncidentDetail = clsSupportIncidentDetail.GetSupportIncidentDetail(typRead.IncidentDetail.ID, typConnection)
        Assert.Equal("Crushed carton, two units", typIncident.Notes)
        Assert.Equal(typNote.ID, typIncident.SupportNotesID)
        Assert.Equal(1L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [SupportIncidentDetail]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WorkOnASupportNoteIsOpenedAndClosedAsOneActivity()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsSupport_Notes.OpenActivityHistory(31, typConnection))
        Dim typActivity As cls_SupportActivityHistory = clsSupportActivityHistory.GetSupportActivityHistory(" WHERE [SupportNoteID] = 31", typConnection)
        Assert.True(typActivity.ID > 0)
        Assert.Equal(Date.MinValue, typActivity.EndDate)

        Assert.True(clsSupport_Notes.CloseActivityHistory(typActivity, typConnection))
        Dim typClosed As cls_SupportActivityHistory = clsSupportActivityHistory.GetSupportActivityHistory(typActivity.ID, typConnection)
        Assert.True(typClosed.EndDate >= typClosed.StartDate)
        Assert.NotEqual(Date.MinValue, typClosed.EndDate)
        Assert.Equal(1L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [SupportActivityHistory]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASyncRunStampsItsTimesAndLastPostOnTheClasssConfigAndStatus()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typConfig As New cls_SyncConfig With {.FullClassName = "DBStructure.cls_Debtor", .GUID = Guid.NewGuid, .Active = True, .ChunkSizeGET = 10}
        Assert.True(clsSyncConfig.InsertSyncConfig(typConfig, typConnection))
        Assert.True(clsSyncLogStatus.InsertSyncLogStatus(New cls_SyncLogStatus With {.ClassName = "cls_Debtor", .WarehouseID = 1, .SyncConfigID = typConfig.ID}, typConnection))
        Dim dtoRequest As New DateTimeOffset(2026, 5, 4, 14, 5, 9, TimeSpan.FromHours(2))
        typConfig.SyncRequestDateTime = dtoRequest
        typConfig.LastGetSyncDateTime = dtoRequest.AddMinutes(1)
        typConfig.LastPostSyncDateTime = dtoRequest.AddMinutes(2)
        typConfig.LastPostSyncGUID = Guid.NewGuid

        Dim clsRun As New clsSync()
        clsRun.UpdateSyncRequestDateTime(typConnection, typConfig)
        clsRun.UpdateLastGetSyncDateTime(typConnection, typConfig)
        clsRun.UpdateLastPostSyncGUID(typConnection, typConfig)
        clsRun.UpdateLastPostSyncDateTime(typConnection, typConfig)

        Dim typRead As cls_SyncConfig = clsSyncConfig.Populate_SyncConfig(typConnection.dbcConnector.GetDataSet(clsSyncConfig.GetSQL_SyncConfig(typConnection, " WHERE [ID] = " & typConfig.ID)), typConnection)
        Assert.Equal(dtoRequest, typRead.SyncRequestDateTime)
        Assert.Equal(dtoRequest.AddMinutes(1), typRead.LastGetSyncDateTime)
        Assert.Equal(dtoRequest.AddMinutes(2), typRead.LastPostSyncDateTime)
        Assert.Equal(typConfig.LastPostSyncGUID, typRead.LastPostSyncGUID)
        Dim typStatus As cls_SyncLogStatus = clsSyncLogStatus.GetSyncLogStatus(" WHERE [ClassName] = 'cls_Debtor'", typConnection)
        Assert.Equal(dtoRequest, typStatus.SyncRequestDateTime)
        ' The status moves on through its own update.
        typStatus.SyncStatus = SyncStatus.Completed
        Assert.True(clsSyncLogStatus.UpdateSyncLogStatus(typStatus, typConnection))
        Assert.Equal(SyncStatus.Completed, clsSyncLogStatus.GetSyncLogStatus(typStatus.ID, typConnection).SyncStatus)
        ' A site whose database version differs from the server's is refused.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SYS_PREFERENCES', 'CurrentVersion', 'Version', 7.25)")
        Assert.Equal(7.25D, clsRun.GetDBVersion(typConnection))
        Assert.False(clsRun.IsDBVersionInValid(clsRun.GetDBVersion(typConnection), 7.25D))
        Assert.True(clsRun.IsDBVersionInValid(clsRun.GetDBVersion(typConnection), 7.2D))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASupportNotesRemindersAndHandOffsAreMarkedOnIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [TextField2], [TextField3], [NumField1], [NumField2], [Active]) VALUES ('AUTO_NUMBER', 'SUPPORT_NOTES', 'Support notes', 'Support_Notes', 'TxnNo', 'SN', 5, 1, 1)")
        Dim typNote As New cls_Support_Notes With {.NoteDescription = "Slow screens", .TxnDate = #2026-06-01#, .TxnTime = #2026-06-01 10:00:00#, .SupportLines = {}}
        Assert.True(clsSupport_Notes.InsertSupport_Notes(typNote, False, typConnection))
        Assert.Equal("SN00001", clsSupport_Notes.GetSupportNo(typNote.ID, typConnection))
        Assert.Equal("", clsSupport_Notes.GetSupportNo(typNote.ID + 1, typConnection))
        ' The next number comes from the statement the note's insert embeds.
        Assert.Equal("SN00002", Scalar(typConnection, clsSupport_Notes.GetSupport_NotesNo(typConnection)))

        Assert.True(clsSupport_Notes.UpdateSupportNotes_ReminderEmailSent(typNote.ID, typConnection))
        Assert.True(clsSupport_Notes.UpdateSupportNotes_ReminderEmailSent(typNote.ID, typConnection))
        clsSupport_Notes.SetEmailedToLP(typNote.ID, typConnection)
        clsSupport_Notes.SetEmailedToJira(typNote.ID, typConnection)

        Dim rowNote As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [NumRemindersSent], [LastReminderSent], [EmailedToLP], [EmailedToTRL], [EmailedToJIRA] FROM [Support_Notes] WHERE [ID] = @p0", New Hashtable From {{"@p0", typNote.ID}}).Rows(0)
        Assert.Equal(2L, CLng(rowNote("NumRemindersSent")))
        Assert.False(IsDBNull(rowNote("LastReminderSent")))
        Assert.Equal({1L, 0L, 1L}, {CLng(rowNote("EmailedToLP")), CLng(rowNote("EmailedToTRL")), CLng(rowNote("EmailedToJIRA"))})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASyncSitesDatabaseAndJobAreEditedInPlaceAndARecordsTimeCorrected()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsSYN_Database.InsertSYN_Database(New cls_SYN_Database With {.Code = "SITE1", .Name = "Site one", .DBServerAddress = "localhost", .DBServerPortNo = "1433", .DBName = "site1", .DBUserName = "sync"}, typConnection))
        Dim typDatabase As cls_SYN_Database = clsSYN_Database.GetSYN_Database(" WHERE [Code] = 'SITE1'", typConnection)
        Assert.True(clsSYN_Job.InsertSYN_Job(New cls_SYN_Job With {.Code = "PRODUCTS", .Description = "Send products", .DBReferenceID = typDatabase.ID, .SQLStatement = "SELECT * FROM [Product]"}, typConnection))
        Dim typJob As cls_SYN_Job = clsSYN_Job.GetSYN_Job(" WHERE [Code] = 'PRODUCTS'", typConnection)
        Assert.True(clsSYN_Records.InsertSYN_Records(New cls_SYN_Records With {.JogLogID = 3, .ReferenceTypeID = 1, .ReferenceID = 77, .SyncDateTime = #2026-05-04 09:01:00#}, typConnection))

        typDatabase.DBServerAddress = "site1.local"
        typDatabase.DBName = "site1_live"
        Assert.True(clsSYN_Database.UpdateSYN_Database(typDatabase, typConnection))
        typJob.SQLStatement = "SELECT * FROM [Product] WHERE [Active] = 1"
        Assert.True(clsSYN_Job.UpdateSYN_Job(typJob, typConnection))
        Dim typRecord As cls_SYN_Records = clsSYN_Records.GetSYN_Records(" WHERE [JogLogID] = 3", typConnection)
        typRecord.SyncDateTime = #2026-05-04 09:05:00#
        Assert.True(clsSYN_Records.UpdateSYN_Records(typRecord, typConnection))

        Dim typReadDatabase As cls_SYN_Database = clsSYN_Database.GetSYN_Database(typDatabase.ID, typConnection)
        Assert.Equal("site1.local", typReadDatabase.DBServerAddress)
        Assert.Equal("site1_live", typReadDatabase.DBName)
        Assert.Equal("SELECT * FROM [Product] WHERE [Active] = 1", clsSYN_Job.GetSYN_Job(typJob.ID, typConnection).SQLStatement)
        Assert.Equal(#2026-05-04 09:05:00#, clsSYN_Records.GetSYN_Records(typRecord.ID, typConnection).SyncDateTime)
        Assert.Equal(1L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [SYN_Database]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AParameterGroupsRowsAreLookedUpByFlagNumberAndCondition()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lRoadID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1], [NumField1], [Active]) VALUES ('FREIGHT_TYPE', 'ROAD', 'Road', 1, 2.5, 1)")
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1], [NumField1], [Active]) VALUES ('FREIGHT_TYPE', 'AIR', 'Air', 0, 4, 1)")
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1], [NumField1], [Active]) VALUES ('FREIGHT_TYPE', 'SEA', 'Sea', 1, 9, 0)")

        Assert.True(clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.ID, lRoadID, ManageParameters.ReturnTypes.FlagField1))
        Assert.False(clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.Code, "AIR", ManageParameters.ReturnTypes.FlagField1))
        Assert.Equal(2.5D, clsParamVar.GetNumericValue(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.Code, "ROAD", ManageParameters.ReturnTypes.NumField1))
        Assert.Equal(0D, clsParamVar.GetNumericValue(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.Code, "SEA", ManageParameters.ReturnTypes.NumField1, False, True))
        Assert.Equal(4D, clsParamVar.GetNumericValueByRowFilter(typConnection, "FREIGHT_TYPE", "NumField1 > 3 AND Active = 1", ManageParameters.ReturnTypes.NumField1))
        ' Lists by condition keep to the active rows; the grid view lists them all, by code.
        Assert.Equal({"ROAD"}, clsParamVar.GetParamList_Condition(typConnection, "FREIGHT_TYPE", "FlagField1 = 1").Select(Function(x) x.Code).ToArray())
        Assert.Equal({"AIR", "ROAD", "SEA"}, clsParamVar.GetParamDataView(typConnection, "FREIGHT_TYPE", False, True).Cast(Of DataRowView).Select(Function(r) r("Code").ToString).ToArray())
        Assert.Equal({"AIR", "ROAD"}, clsParamVar.GetDataset(typConnection, "FREIGHT_TYPE", True, True).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Code").ToString).ToArray())
        Assert.Equal("Sea", clsParamVar.GetDataset(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.Code, "SEA").Tables(0).Rows(0)("Description").ToString)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARecordsUpdateHistoryFollowsItToItsNewID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lUserID As Long = Add(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')")
        Dim objLog As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QC_IntervalHeader, typConnection)
        Dim objOtherLog As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QA_AnswersHeader, typConnection)
        Assert.True(objLog.StampUserUpdate(eUserUpdateType.Created, 42, 0, lUserID, #2026-03-01 08:00#))
        Assert.True(objLog.StampUserUpdate(eUserUpdateType.UpdateSaved, 42, 0, lUserID, #2026-03-02 09:00#))
        Assert.True(objOtherLog.StampUserUpdate(eUserUpdateType.Created, 42, 0, lUserID, #2026-03-01 08:00#))

        ' Only this reference type's entries move to the new ID.
        Assert.True(objLog.ReplaceIDValues(New Hashtable From {{42L, 205L}}))
        Assert.Equal(0L, objLog.GetUserUpdateLog(" WHERE [ReferenceID] = 42 AND [ReferenceTypeID] = " & objLog.GetRecentLogEntry(205, eUserUpdateType.Created).ReferenceTypeID).ID)
        Assert.Equal(#2026-03-02 09:00#, objLog.GetUserUpdateLog(" WHERE [ReferenceID] = 205 ORDER BY [UpdateDate] DESC").UpdateDate)
        Assert.Equal(#2026-03-01 08:00#, objOtherLog.GetRecentLogEntry(42, eUserUpdateType.Created).UpdateDate)
        Assert.Equal(3L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [UserUpdateLog]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
