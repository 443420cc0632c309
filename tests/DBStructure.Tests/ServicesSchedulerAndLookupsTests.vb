''' <summary>
''' The services' jobs on the stand-in database: the task scheduler's end request, SMS templates kept one active
''' a purpose, standard audit messages, and parameter groups looked up by name and ID.
''' </summary>
Public Class ServicesSchedulerAndLookupsTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub SchedulerEndRequestIsRaisedWithdrawnAndRaisedAgainOnOneRow()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The test expects a database in which no end request has been raised yet.
        Assert.False(clsTaskSchedule.isEndRequested(typConnection))

        Assert.True(clsTaskSchedule.RequestEndScheduler(typConnection))
        Assert.True(clsTaskSchedule.isEndRequested(typConnection))
        ' Raising an end request does not also raise a pause request.
        Assert.False(clsTaskSchedule.isPauseRequested(typConnection))
        ' The scheduler stops and withdraws the request; a later request re-arms the same row.
        Assert.True(clsTaskSchedule.RequestEndScheduler_Remove(typConnection))
        Assert.False(clsTaskSchedule.isEndRequested(typConnection))
        Assert.True(clsTaskSchedule.RequestEndScheduler(typConnection))
        Assert.True(clsTaskSchedule.isEndRequested(typConnection))
        ' The table holds one row after raise, withdraw and raise again, so each request reuses
        ' the row rather than adding one.
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [TaskSchedule]").Rows(0)(0)))
        ' Every test ends with this check. A call that returns success while logging an error to
        ' the connection's message handler still fails the test.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SmsTemplateIsEditedAndMadeTheOnlyActiveOneForItsPurpose()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both templates serve purpose 5, so two are active for one purpose until the edited one
        ' is made the only active template.
        Assert.True(clsSMSTemplate.InsertSMSTemplate(New cls_SMSTemplate With {.TemplateName = "Booked", .TemplateForID = 5, .Message = "Booked"}, typConnection))
        Assert.True(clsSMSTemplate.InsertSMSTemplate(New cls_SMSTemplate With {.TemplateName = "Booked today", .TemplateForID = 5, .Message = "Booked"}, typConnection))
        ' The filter is passed as SQL text with its own leading space and WHERE keyword.
        Dim typTemplate As cls_SMSTemplate = clsSMSTemplate.GetSMSTemplate(" WHERE [TemplateName] = 'Booked today'", typConnection)

        ' The edited name may not take another template's; its own is free to keep.
        Assert.True(clsSMSTemplate.IsExist_SMSTemplateCode("Booked", typConnection, typTemplate.ID))
        Assert.False(clsSMSTemplate.IsExist_SMSTemplateCode("Booked today", typConnection, typTemplate.ID))
        typTemplate.Message = "Consignment <<ConsignmentNo>> is booked for today"
        Assert.True(clsSMSTemplate.UpdateSMSTemplate(typTemplate, typConnection))
        ' Deactivates the other templates for purpose 5 and leaves the given ID out. The checks
        ' below show that no other active template remains for the purpose, and that "Booked" now
        ' reads as No.
        Assert.True(clsSMSTemplate.UpdateTemplateFor_InActive(5, typTemplate.ID, typConnection))

        ' Reading by ID, rather than by filter, shows that the update saved the new message text.
        Assert.Equal("Consignment <<ConsignmentNo>> is booked for today", clsSMSTemplate.GetSMSTemplate(typTemplate.ID, typConnection).Message)
        Assert.False(clsSMSTemplate.IsExist_TemplateFor(5, typTemplate.ID, typConnection))
        Assert.Equal(DBConnector.YesNoType.No, clsSMSTemplate.GetSMSTemplate(" WHERE [TemplateName] = 'Booked'", typConnection).Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StandardAuditMessageIsRewordedAndFoundAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typMessage As New cls_AuditLog_StandardMessage With {.SourceEnum = 3, .ActionEnum = 2, .OldValue = "Open", .NewValue = "Closed", .Description = "Status changed"}
        ' Returns the ID of a matching message, inserting the message first if none exists.
        Dim lID As Long = clsAuditLog_StandardMessage.GetID_InsertIfNew(typConnection, typMessage)

        Dim typStored As cls_AuditLog_StandardMessage = clsAuditLog_StandardMessage.GetAuditLog_StandardMessage(lID, typConnection)
        typStored.Description = "Closed by the depot"
        Assert.True(clsAuditLog_StandardMessage.UpdateAuditLog_StandardMessage(typStored, typConnection))

        ' The sought object leaves Description unset, so the match rests on source, action, old
        ' value and new value.
        Dim typSought As New cls_AuditLog_StandardMessage With {.SourceEnum = 3, .ActionEnum = 2, .OldValue = "Open", .NewValue = "Closed"}
        Assert.Equal(lID, clsAuditLog_StandardMessage.IfExists(typConnection, typSought))
        ' IfExists copies the stored description into the object it was given, so the wording
        ' saved by the update comes back.
        Assert.Equal("Closed by the depot", typSought.Description)
        ' Swapping the old and new values gives no match, and 0 means not found. The direction of
        ' the change is part of the key.
        Assert.Equal(0L, clsAuditLog_StandardMessage.IfExists(typConnection, New cls_AuditLog_StandardMessage With {.SourceEnum = 3, .ActionEnum = 2, .OldValue = "Closed", .NewValue = "Open"}))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ParameterGroupIsNamedByItsRowsAndDescriptionIDsAndFoundActive()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The group's first row is inactive, so the group starts out inactive.
        Dim lParamID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Active]) VALUES ('DELIVERY_ZONE', 'NORTH', 'North', 0)")
        Dim lDescID As Long = Add(typConnection, "INSERT INTO [ParamDescHeader] ([ParamName], [Description]) VALUES ('DELIVERY_ZONE', 'Delivery zones')")

        ' The name is found from a Param row's ID here and from a description header's ID on the
        ' next line, so the two lookups read different tables.
        Assert.Equal("DELIVERY_ZONE", clsParamVar.GetParamName(typConnection, lParamID))
        Assert.Equal("DELIVERY_ZONE", clsParamVar.GetParamDescName(typConnection, lDescID))
        ' The group counts as active once one of its rows is.
        Assert.False(clsParamVar.IsActiveParam(typConnection, "DELIVERY_ZONE"))
        ' Adding one active row makes the whole group active, even though the NORTH row stays
        ' inactive.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Active]) VALUES ('DELIVERY_ZONE', 'SOUTH', 'South', 1)")
        Assert.True(clsParamVar.IsActiveParam(typConnection, "DELIVERY_ZONE"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TaskIsRunNowOnRequestResetAndDisabledAlone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typNightly As New cls_TaskSchedule(typConnection) With {.ScheduleName = "Nightly", .Description = "Nightly run", .Enabled = DBConnector.YesNoType.Yes}
        ' A second task makes it possible to check that each call touches only the ID it is given.
        Dim typHourly As New cls_TaskSchedule(typConnection) With {.ScheduleName = "Hourly", .Description = "Hourly run", .Enabled = DBConnector.YesNoType.Yes}
        Assert.True(clsTaskSchedule.SaveTaskSchedule(typNightly, typConnection, False))
        Assert.True(clsTaskSchedule.SaveTaskSchedule(typHourly, typConnection, False))
        Dim sRead As String = "SELECT [RunNow], [Enabled] FROM [TaskSchedule] WHERE [ID] = @p0"
        ' Reads RunNow and Enabled for one ID through a bound parameter and returns the first row,
        ' so it fails if that ID has no row.
        Dim Read = Function(lID As Long) typConnection.dbcConnector.GetDataTable(sRead, New Hashtable From {{"@p0", lID}}).Rows(0)

        Assert.True(clsTaskSchedule.RunTaskNow(typConnection, typNightly.ID))
        Assert.Equal(1L, CLng(Read(typNightly.ID)("RunNow")))
        ' Only the requested task is flagged to run now.
        Assert.Equal(0L, CLng(Read(typHourly.ID)("RunNow")))
        Assert.True(clsTaskSchedule.ResetRunTaskNow(typConnection, typNightly.ID))
        Assert.Equal(0L, CLng(Read(typNightly.ID)("RunNow")))
        Assert.True(clsTaskSchedule.DisableTask(typConnection, typNightly.ID))
        Assert.Equal(0L, CLng(Read(typNightly.ID)("Enabled")))
        ' Disabling the nightly task leaves the hourly task enabled.
        Assert.Equal(1L, CLng(Read(typHourly.ID)("Enabled")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LanguagesAreListedByDescription()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Add(typConnection, "INSERT INTO [Language] ([Code], [Description], [CultureInfoName]) VALUES ('DE', 'German', 'de-DE')")
        Add(typConnection, "INSERT INTO [Language] ([Code], [Description], [CultureInfoName]) VALUES ('FR', 'French', 'fr-FR')")

        Dim dtsLanguages As DataSet = clsLanguage.GetLanguages(typConnection)
        ' English is not inserted here, so the database already holds it. The order English,
        ' French, German differs from the insertion order DE then FR, which shows the list is
        ' sorted by description.
        Assert.Equal({"English", "French", "German"}, dtsLanguages.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Description"))).ToArray)
        ' Search_Language takes a SQL filter clause and returns a DataSet.
        Assert.Equal("fr-FR", CStr(clsLanguage.Search_Language(typConnection, " WHERE [Code] = 'FR'").Tables(0).Rows(0)("CultureInfoName")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UserNameIsFoundByTheUsersID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lUserID As Long = Add(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('jsmith', 'Jo Smith')")

        Assert.Equal("jsmith", clsUser.GetUserUName(lUserID, typConnection))
        ' An ID with no user gives an empty string. ID + 100 is expected to be free in this
        ' database.
        Assert.Equal("", clsUser.GetUserUName(lUserID + 100, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UsersMenuHoverDelayIsTheirOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Sets the shared system version before the preferences are built and saved.
        sysInfo.SystemCurrentVersion = "1.65"
        Dim typPreferences As New cls_UserPreferences With {.UserID = 6, .UseMenuHoverDelay = DBConnector.YesNoType.Yes}
        ' MenuHoverDelay is a property that takes the connection as an argument.
        typPreferences.MenuHoverDelay(typConnection) = 400
        Assert.True(clsUserPreferences.InsertUserPreferences(typPreferences, typConnection))

        ' Reading by user ID 6 gives back that user's own stored delay.
        Assert.Equal(400, clsUserPreferences.GetMenuHoverDelay(6, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SupportStatusRowGivesItsStatus()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' LoadData fills the shared status ID fields that the two lookups below map back to their
        ' enum values.
        clsSupport_StatusVariables.LoadData(typConnection)

        Assert.Equal(ICS_Enums.eSupportStatus.Closed, clsSupport_StatusVariables.GetStatusEnum(clsSupport_StatusVariables.lStatusID_Closed, typConnection))
        Assert.Equal(ICS_Enums.eSupportStatus.Open, clsSupport_StatusVariables.GetStatusEnum(clsSupport_StatusVariables.lStatusID_Open, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CrmNoteOnAConsignmentIsFoundAndClosingItOpensTheNextVisit()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Looks up the ID of the INTERVAL parameter whose NumField1 holds the Week value, so the
        ' recurrence below is one week.
        Dim lWeeksID As Long = clsParamVar.GetID(typConnection, "INTERVAL", EnumIntervalType.Week, ManageParameters.ReturnTypes.NumField1)
        ' The status IDs are kept for the process; this database's rows are read afresh.
        clsCRM_Notes.StatusID_Open(typConnection) = 0
        clsCRM_Notes.StatusID_Closed(typConnection) = 0
        Dim typNote As New cls_CRM_Notes With {.TxnDate = #2026-06-17#, .Detail = "Follow up the delivery", .Contact = "Jo",
                                               .StatusID = clsCRM_Notes.StatusID_Open(typConnection), .RecurrenceFlag = DBConnector.YesNoType.Yes,
                                               .RecurrenceInterval = 1, .RecurrenceIntervalID = lWeeksID, .NextDueDate = #2026-06-24#,
                                               .DocReferenceType = ReferenceType.CONSIGNMENT, .DocReferenceID = 31}
        ' InsertCRM_Notes sets typNote.ID, which the lookups below rely on.
        Assert.True(clsCRM_Notes.InsertCRM_Notes(typNote, typConnection))
        Assert.True(clsCRM_Notes.DoesCRMNoteExist(ReferenceType.CONSIGNMENT, 31, typConnection))
        ' The check matches both the reference type and the document ID, so consignment 32 has no
        ' note.
        Assert.False(clsCRM_Notes.DoesCRMNoteExist(ReferenceType.CONSIGNMENT, 32, typConnection))

        Dim typRead As cls_CRM_Notes = clsCRM_Notes.GetCRM_Notes(typNote.ID, typConnection)
        typRead.StatusID = clsCRM_Notes.StatusID_Closed(typConnection)
        ' Saving a recurring note as Closed makes the update add a follow-up note that points back
        ' to it through PreviousTaskID.
        Assert.True(clsCRM_Notes.UpdateCRM_Notes(typRead, typConnection))
        Dim typNext As cls_CRM_Notes = clsCRM_Notes.GetCRM_Notes(" WHERE [PreviousTaskID] = " & typNote.ID, typConnection)
        ' The follow-up takes a transaction number of its own, CN0002 here, and starts Open while
        ' the original stays Closed.
        Assert.Equal("CN0002", typNext.TxnNo)
        Assert.Equal(clsCRM_Notes.StatusID_Open(typConnection), typNext.StatusID)
        Assert.Equal(clsCRM_Notes.StatusID_Closed(typConnection), clsCRM_Notes.GetCRM_Notes(typNote.ID, typConnection).StatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SyncScheduleCodeIsTakenOnlyByAnotherSchedule()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typSchedule As New cls_SYN_Schedule With {.Code = "NIGHTLY", .Name = "Every night", .JobID = 1, .StartDateTime = #2026-05-01 23:00#, .EndDateTime = #2026-12-31 23:00#, .Frequency = 1}
        Assert.True(clsSYN_Schedule.InsertSYN_Schedule(typSchedule, typConnection))
        Dim lID As Long = clsSYN_Schedule.GetSYN_Schedule(" WHERE [Code] = 'NIGHTLY'", typConnection).ID

        Assert.True(clsSYN_Schedule.IsExist_SYN_Schedule("NIGHTLY", typConnection))
        ' Passing the schedule's own ID excludes its row, so an edit may keep its own code.
        Assert.False(clsSYN_Schedule.IsExist_SYN_Schedule("NIGHTLY", typConnection, lID))
        ' An unknown code is not taken.
        Assert.False(clsSYN_Schedule.IsExist_SYN_Schedule("HOURLY", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
