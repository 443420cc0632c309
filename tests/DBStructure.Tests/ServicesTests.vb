''' <summary>
''' The service modules on the stand-in database: CRM prospects, support notes, task schedules,
''' reservations (RMS) and point of sale.
''' </summary>
Public Class ServicesTests

    ''' <summary>A connection whose ADDRESS preferences switch automatic geocoding off, so no test calls the geocoder.</summary>
    Friend Shared Function ConnectWithoutGeocoding() As clsConnectionVars
        ' Looks up the ADDRESS group's ID by its code, then adds a DO_NOT_AUTOMATICALLY_GEOCODE
        ' client preference with Yes as its default under that group. The insert is asserted, so
        ' the connection is only returned once the preference row exists, before any caller saves
        ' an address.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        Dim colParameters As New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)", colParameters))
        Return typConnection
    End Function

    <Fact>
    Public Sub InsertedProspectIsReadBackWithItsAddress()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        ' Priority 9 is deliberately above the allowed range, so the read-back below shows it
        ' clamped to the top value, 5.
        Dim typProspect As New cls_Prospect With {.ProspectNo = "P001", .ProspectName = "Acme Pty Ltd", .Priority = 9,
                                                 .EstimatedSaleDate = #2026-03-01#, .EstimatedSaleValue = 1500D, .LastUpdated = Now}
        typProspect.PostalAddress = New cls_Address With {.Address = "5 High Street", .Suburb = "Parramatta", .Postcode = "2150"}

        ' The read that follows uses typProspect.ID, so InsertProspect is expected to write the
        ' new row's ID back into the object it was given.
        Assert.True(clsProspect.InsertProspect(typProspect, typConnection))
        Dim typRead As cls_Prospect = clsProspect.GetProspect(typProspect.ID, typConnection)

        Assert.Equal("Acme Pty Ltd", typRead.ProspectName)
        Assert.Equal("Parramatta", typRead.PostalAddress.Suburb)
        ' Priority is kept within 1 to 5.
        Assert.Equal(5, typRead.Priority)
        ' Without an ID to exclude, any prospect numbered P001 counts, so the one just inserted is
        ' found.
        Assert.True(clsProspect.IsExist_Prospect("P001", typConnection))
        ' The third argument excludes that ID from the search, so the record being edited is not
        ' reported as a duplicate of its own number.
        Assert.False(clsProspect.IsExist_Prospect("P001", typConnection, typProspect.ID))
        ' An empty message history means no call in the test raised a warning or error through the
        ' connection's handler; every test ends with this check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SavedMonthlyTaskScheduleIsReadBackWithItsDayTimeAndConfigLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector
        ' The new TASKSCHEDULECONFIG parameter row supplies a real config ID, read from Identity
        ' straight after the insert, for the first config line.
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [Active]) VALUES ('TASKSCHEDULECONFIG', 'EMAIL_TO', 'Send the report to', 1)"))
        Dim lConfigID As Long = dbc.Identity
        Dim typSchedule As New cls_TaskSchedule(typConnection) With {.ScheduleName = "Month end", .Description = "Month end run"}
        typSchedule.TaskFrequency.ScheduleType = eTaskScheduleType.DayOfMonth
        ' The day-31 line is added before the day-15 line, so the order read back shows that the
        ' read sorts by day and does not keep insertion order.
        typSchedule.TaskFrequency.TaskScheduleDayTime.Add(New cls_TaskScheduleDayTime With {.SchedDay = 31, .TimeFrom = "08:30", .TimeTo = "09:00"})
        ' No TimeTo is given here; only TimeFrom is needed for a line to be saved.
        typSchedule.TaskFrequency.TaskScheduleDayTime.Add(New cls_TaskScheduleDayTime With {.SchedDay = 15, .TimeFrom = "07:00"})
        typSchedule.TaskScheduleConfig.Add(New cls_TaskScheduleConfig With {.TaskConfigID = lConfigID, .ConfigValue = "accounts@example.test"})
        ' A config ID of 0 marks a line that refers to no config parameter.
        typSchedule.TaskScheduleConfig.Add(New cls_TaskScheduleConfig With {.TaskConfigID = 0, .ConfigValue = "skipped"})

        Assert.True(clsTaskSchedule.SaveTaskSchedule(typSchedule, typConnection, False))
        ' The day-time and config lines checked below come from this read, made with the third
        ' argument True.
        Dim typRead As cls_TaskSchedule = clsTaskSchedule.GetTaskSchedule(typSchedule.ID, typConnection, True)

        Assert.Equal("Month end", typRead.ScheduleName)
        Assert.Equal(eTaskScheduleType.DayOfMonth, typRead.TaskFrequency.ScheduleType)
        ' The lines come back ordered by day; a late day defaults to the month's last day.
        Assert.Equal({15, 31}, typRead.TaskFrequency.TaskScheduleDayTime.Select(Function(x) x.SchedDay).ToArray())
        ' Index 1 is the day-31 line once the lines are ordered by day (15, then 31).
        Dim typLine As cls_TaskScheduleDayTime = typRead.TaskFrequency.TaskScheduleDayTime(1)
        ' Day 31 does not exist in every month, so the line reports what to do in a shorter month.
        Assert.Equal(eShortMonthDayAction.LastDay, typLine.ValidDayAction(typConnection))
        ' The next trigger is worked out from the line's day, its TimeFrom and its day action.
        Dim dtNext As Date = clsTaskScheduleDayTime.GetNextTriggerDate(typLine, typConnection)
        Assert.True(dtNext > Now)
        ' The trigger lands on the month's last day whatever its length: the 30th in a 30-day
        ' month, the 28th or 29th in February.
        Assert.Equal(Date.DaysInMonth(dtNext.Year, dtNext.Month), dtNext.Day)
        ' The trigger's time of day is the line's TimeFrom, 08:30; TimeTo does not move it.
        Assert.Equal(New TimeSpan(8, 30, 0), dtNext.TimeOfDay)
        ' Only the config line with a config ID is kept.
        Assert.Equal({"accounts@example.test"}, typRead.TaskScheduleConfig.Select(Function(x) x.ConfigValue).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReservationIsLoggedAndOverlappingBookingsOfTheRecordClash()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim dbc = typConnection.dbcConnector
        ' Status IDs are read from the reservation status lookup by enum, so the test does not
        ' depend on how the rows are numbered.
        Dim lActiveID As Long = CLng(clsRMS_ReservationStatusVar.GetValue(eRMS_ReservationStatus.Active, typConnection))
        Dim lSignedOutID As Long = CLng(clsRMS_ReservationStatusVar.GetValue(eRMS_ReservationStatus.SignedOut, typConnection))
        Dim typReservation As New cls_RMS_Reservations With {.RecordID = 42, .FromDate = #2026-05-10#, .ToDate = #2026-05-12#,
                                                             .ReservedByID = 3, .StatusID = lActiveID, .ReceiverName = "Records room"}

        ' An empty search criteria object is passed; the clash checks below build their own.
        Assert.True(clsRMS_Reservations.InsertRMS_Reservations(typReservation, New cls_RMS_ReservationSearchCriteria, typConnection))
        ' The newest row in RMS_Reservations is the one just inserted, so its ID is taken as
        ' MAX(ID).
        Dim lReservationID As Long = CLng(dbc.GetDataSet("SELECT MAX([ID]) AS [ID] FROM [RMS_Reservations]").Tables(0).Rows(0)("ID"))
        Dim typRead As cls_RMS_Reservations = clsRMS_Reservations.GetRMS_Reservations(lReservationID, typConnection)
        ' The insert also writes a transaction log row, which is read back here for checking.
        Dim dtsLog As DataSet = dbc.GetDataSet("SELECT [RecordID], [ReferenceID], [TransactionType], [SignoutUserID] FROM [RMS_Transactions]")

        Assert.Equal("Records room", typRead.ReceiverName)
        Assert.Equal(#2026-05-12#, typRead.ToDate)
        Assert.False(typRead._IsParentReservation)
        ' Exactly one log row is written per reservation insert.
        Assert.Equal(1, dtsLog.Tables(0).Rows.Count)
        Assert.Equal(CLng(eRMS_TransactionType.ResEntry), CLng(dtsLog.Tables(0).Rows(0)("TransactionType")))
        Assert.Equal(lReservationID, CLng(dtsLog.Tables(0).Rows(0)("ReferenceID")))
        ' The log's sign-out user is the reservation's ReservedByID, 3.
        Assert.Equal(3L, CLng(dtsLog.Tables(0).Rows(0)("SignoutUserID")))
        ' An overlapping booking of the same record clashes; one that starts when it ends does not.
        Dim typCheck As New cls_RMS_ReservationSearchCriteria With {.lRecordID = 42, .dteFromDate = #2026-05-11#, .dteToDate = #2026-05-14#,
                                                                    .lResStatusID_Active = lActiveID, .lResStatusID_SignedOut = lSignedOutID}
        ' A request for days 11 to 14 overlaps the booking for days 10 to 12, so it clashes.
        Assert.True(clsRMS_Reservations.CheckRMS_Reservations(typCheck, typConnection))
        ' The clashing reservation's ID is returned for the same criteria.
        Assert.Equal(lReservationID, clsRMS_Reservations.GetRMS_ReservationsID(typCheck, typConnection))
        typCheck.dteFromDate = #2026-05-12#
        ' A request from day 12 to day 14 touches the booking only at its end day, and that
        ' boundary does not count as an overlap.
        Assert.False(clsRMS_Reservations.CheckRMS_Reservations(typCheck, typConnection))
        ' The reservation being edited does not clash with itself.
        typCheck.dteFromDate = #2026-05-10#
        typCheck.dteToDate = #2026-05-12#
        ' Setting lReservationID excludes that reservation from the check, so the same dates as
        ' the booking (days 10 to 12) do not clash.
        typCheck.lReservationID = lReservationID
        Assert.False(clsRMS_Reservations.CheckRMS_Reservations(typCheck, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SavedPosGroupIsListedOnlyForEmployeesOfItsGroupOnThisTerminal()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector
        ' The POS group reference type ID is read from NumField1 of the POS_ATTRIBUTE_REFERENCE
        ' parameter; groups and their attributes are stored against this type.
        Dim lGroupTypeID As Long = clsParamVar.GetID(typConnection, "POS_ATTRIBUTE_REFERENCE", ePOSAttributeReference.POS_Group, ManageParameters.ReturnTypes.NumField1)
        Assert.True(dbc.ExecSQL("INSERT INTO [POSScreen] ([Name], [Description], [Active]) VALUES ('Front', 'Front counter', 1)"))
        Dim lScreenID As Long = dbc.Identity
        ' POSScreenID links the group to the screen just added, which is the screen passed to the
        ' lookup below.
        Dim typGroup As New cls_POSGroup(typConnection) With {.Name = "Drinks", .Description = "Cold drinks", .POSScreenID = lScreenID}
        typGroup.AttributeList.Add(New cls_POSAttribute With {.AttributeName = "BackColor", .AttributeValue = "Blue"})

        ' SaveObject writes the group and its attribute list and sets typGroup.ID, which the
        ' parameters below need.
        typGroup.SaveObject()

        ' One parameter table serves the following inserts; each statement uses only the keys it
        ' names.
        Dim colParameters As New Hashtable From {{"@Machine", Environment.MachineName}, {"@ScreenID", lScreenID}, {"@GroupID", typGroup.ID}, {"@TypeID", lGroupTypeID}}
        ' Terminal group 5 has this screen, and the next insert gives it the machine running the
        ' test, so the lookup below finds a terminal for Environment.MachineName.
        Assert.True(dbc.ExecSQL("INSERT INTO [POSTerminalGroupScreen] ([POSTerminalGroupID], [POSScreenID]) VALUES (5, @ScreenID)", colParameters))
        Assert.True(dbc.ExecSQL("INSERT INTO [POSTerminalGroupMachine] ([POSTerminalGroupID], [MachineName], [FriendlyName], [Active]) VALUES (5, @Machine, 'Till 1', 1)", colParameters))
        Assert.True(dbc.ExecSQL("INSERT INTO [POSEmployeeGroup] ([Name], [Active], [NotLoggedInGroup]) VALUES ('Bar staff', 1, 0)"))
        ' The employee group's new ID is added to the shared parameter table before the inserts
        ' that refer to it.
        colParameters.Add("@EmployeeGroupID", dbc.Identity)
        ' The employee group is given the POS group as a function, keyed by reference type and the
        ' group's ID.
        Assert.True(dbc.ExecSQL("INSERT INTO [POSEmployeeGroupFunction] ([POSEmployeeGroupID], [ReferenceTypeID], [ReferenceID]) VALUES (@EmployeeGroupID, @TypeID, @GroupID)", colParameters))
        ' Employees 11 and 12 belong to the employee group; 13 does not.
        Assert.True(dbc.ExecSQL("INSERT INTO [POSEmployeeGroupEmployee] ([POSEmployeeGroupID], [EmployeeID]) VALUES (@EmployeeGroupID, 11), (@EmployeeGroupID, 12)", colParameters))

        Dim lstGroups As List(Of cls_POSGroup) = clsPOSGroup.GetPOSGroupsForEmployee(11, lScreenID, typConnection)

        Assert.Equal({"Drinks"}, lstGroups.Select(Function(x) x.Name).ToArray())
        ' Each listed group carries the POS group reference type it was matched on.
        Assert.Equal(lGroupTypeID, lstGroups(0).ReferenceTypeID)
        Assert.Equal(lScreenID, lstGroups(0).POSScreenID)
        ' The attribute was saved against the group.
        Assert.Equal("Blue", clsPOSAttribute.GetPOSAttribute("WHERE ReferenceTypeID = " & lGroupTypeID & " AND ReferenceID = " & typGroup.ID, typConnection).AttributeValue)
        ' Nobody else, and nobody signed in, sees the group: its employee group is not a not-logged-in group.
        Assert.Empty(clsPOSGroup.GetPOSGroupsForEmployee(13, lScreenID, typConnection))
        Assert.Empty(clsPOSGroup.GetPOSGroupsForEmployee(0, lScreenID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SupportNoteIsNumberedAndSavedWithItsLinesTaskAndStatusHistory()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector
        ' LoadData fills the lStatusID_ values read below, so it must run before any of them is
        ' used.
        clsSupport_StatusVariables.LoadData(typConnection)
        Dim typNote As New cls_Support_Notes With {.NoteDescription = "Printer offline", .Detail = "The label printer stopped.",
                                                   .TxnDate = #2026-06-01#, .TxnTime = #2026-06-01 14:05:30#, .StatusID = clsSupport_StatusVariables.lStatusID_Received}
        typNote.SupportLines = {New cls_SupportLine With {.LineType = ICS_Enums.eSupportLineType.ACTUAL, .LineDetail = "Called the customer", .Hours = 0.5, .TransactionDate = #2026-06-01#}}
        ' Tasks are held in a keyed collection; this single task is added under key 0.
        typNote.SupportTasks.Add(0, New cls_SupportTask With {.Detail = "Replace the cable", .AssignedTo = 4})

        Assert.True(clsSupport_Notes.InsertSupport_Notes(typNote, False, typConnection))
        Dim typRead As cls_Support_Notes = clsSupport_Notes.GetSupport_Notes(typNote.ID, typConnection)
        ' The second note has an empty line array and the Open status, for comparison with the
        ' first note's history.
        Dim typSecond As New cls_Support_Notes With {.NoteDescription = "Second", .TxnDate = #2026-06-02#, .TxnTime = #2026-06-02 09:00:00#,
                                                     .StatusID = clsSupport_StatusVariables.lStatusID_Open, .SupportLines = {}}
        Assert.True(clsSupport_Notes.InsertSupport_Notes(typSecond, False, typConnection))

        ' Note numbers are SN followed by a five-digit counter that rises with each insert: 1 for
        ' the first note, 2 for the second.
        Assert.Equal("SN00001", typNote.TxnNo)
        Assert.Equal("SN00002", typSecond.TxnNo)
        Assert.Equal("Printer offline", typRead.NoteDescription)
        Assert.Equal(clsSupport_StatusVariables.lStatusID_Received, typRead.StatusID)
        Assert.Equal("Replace the cable", clsSupportTask.GetSupportTask(" WHERE [SupportNotesID] = " & typNote.ID, typConnection).Detail)
        ' The single support line was saved against the note's ID.
        Assert.Equal(1, dbc.GetDataSet("SELECT [ID] FROM [SupportLine] WHERE [SupportNoteID] = " & typNote.ID).Tables(0).Rows.Count)
        ' A note read back keeps its lines through an update.
        Assert.Equal({"Called the customer"}, typRead.SupportLines.Select(Function(x) x.LineDetail).ToArray())
        typRead.NoteDescription = "Printer offline again"
        ' The line count is checked again after the update: the note's lines are neither
        ' duplicated nor removed.
        Assert.True(clsSupport_Notes.UpdateSupport_Notes(typRead, False, False, New List(Of KeyValuePair(Of String, String)), typConnection))
        Assert.Equal(1, dbc.GetDataSet("SELECT [ID] FROM [SupportLine] WHERE [SupportNoteID] = " & typNote.ID).Tables(0).Rows.Count)
        ' A note saved with another status than Open shows Open first, then its status, both at the note's time.
        Dim dtsHistory As DataSet = dbc.GetDataSet("SELECT [StatusID], [StatusChangedDate] FROM [SupportStatusHistory] WHERE [SupportNoteID] = " & typNote.ID & " ORDER BY [ID]")
        ' The history rows are ordered by ID, so this shows insertion order: Open was written
        ' before Received.
        Assert.Equal({clsSupport_StatusVariables.lStatusID_Open, clsSupport_StatusVariables.lStatusID_Received}, dtsHistory.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("StatusID"))).ToArray())
        ' The second history row is stamped with the note's TxnTime, including the time of day.
        Assert.Equal(#2026-06-01 14:05:30#, CDate(dtsHistory.Tables(0).Rows(1)("StatusChangedDate")))
        ' A note saved straight as Open gets a single history row, with no separate Open entry in
        ' front of it.
        Assert.Equal(1, dbc.GetDataSet("SELECT [ID] FROM [SupportStatusHistory] WHERE [SupportNoteID] = " & typSecond.ID).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManagersOfTheGivenUsersGroupsAreListed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector
        ' The apostrophe is doubled inside the SQL literal, so the stored username contains one.
        Assert.True(dbc.ExecSQL("INSERT INTO [User] ([Username], [Name], [Email]) VALUES ('BOB', 'Bob Stone', 'bob@example.test'), ('O''BRIEN', 'Pat O''Brien', NULL)"))
        ' Looking up a username that contains an apostrophe must still find the user.
        Dim lStaffID As Long = clsUser.GetUserID("O'BRIEN", typConnection)
        Dim lManagerID As Long = clsUser.GetUserID("BOB", typConnection)
        ' Three groups cover each case: a manager who is a user, a manager ID 99 that matches no
        ' user, and no manager at all.
        Assert.True(dbc.ExecSQL("INSERT INTO [UserGroup] ([Code], [ManagerID]) VALUES ('STORE', " & lManagerID & "), ('GONE', 99), ('NONE', NULL)"))
        ' The staff member is put in groups 1, 2 and 3, the IDs of the three groups just inserted;
        ' the manager is only in group 3, the one with no manager.
        Assert.True(dbc.ExecSQL("INSERT INTO [User_UserGroup] ([UserID], [UserGroupID]) VALUES (" & lStaffID & ", 1), (" & lStaffID & ", 2), (" & lStaffID & ", 3), (" & lManagerID & ", 3)"))

        Dim dvManagers As DataView = clsUser.GetManager(lStaffID, typConnection)
        ' With the third argument True, a blank row with ID 0 is added ahead of the managers.
        Dim dvWithBlank As DataView = clsUser.GetManager(lStaffID, typConnection, True)

        ' Only the group whose manager is a user counts; the manager of the user's own groups, not the signed-in user's.
        Assert.Equal(1, dvManagers.Count)
        ' UsernameAndName puts the username in square brackets, then " - " and the full name.
        Assert.Equal("[BOB] - Bob Stone", dvManagers(0)("UsernameAndName"))
        Assert.Equal(lManagerID, CLng(dvManagers(0)("ID")))
        Assert.Equal({0L, lManagerID}, dvWithBlank.Cast(Of DataRowView).Select(Function(r) CLng(r("ID"))).ToArray())
        ' The manager's only group has no manager, so nobody is listed for them.
        Assert.Empty(clsUser.GetManager(lManagerID, typConnection).Cast(Of DataRowView))
        Assert.Equal("bob@example.test", clsUser.GetUserEmail(lManagerID, typConnection))
        ' An unknown username gives 0, not an error.
        Assert.Equal(0L, clsUser.GetUserID("NOBODY", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ClosingARecurringCrmNoteOpensTheNextOne()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector
        ' The week interval's ID is read from NumField1 of the INTERVAL parameter, by enum.
        Dim lWeeksID As Long = clsParamVar.GetID(typConnection, "INTERVAL", EnumIntervalType.Week, ManageParameters.ReturnTypes.NumField1)
        ' The status IDs are kept for the process; this database's rows are read afresh.
        clsCRM_Notes.StatusID_Open(typConnection) = 0
        clsCRM_Notes.StatusID_Closed(typConnection) = 0
        ' The note is saved already closed, recurring every 2 weeks, with a next due date two
        ' weeks after its own date.
        Dim typNote As New cls_CRM_Notes With {.TxnDate = #2026-06-17#, .Detail = "Quarterly call", .Contact = "Jo",
                                               .StatusID = clsCRM_Notes.StatusID_Closed(typConnection), .RecurrenceFlag = DBConnector.YesNoType.Yes,
                                               .RecurrenceInterval = 2, .RecurrenceIntervalID = lWeeksID, .NextDueDate = #2026-07-01#}

        ' Inserting a closed recurring note also creates the next note, linked back to it through
        ' PreviousTaskID.
        Assert.True(clsCRM_Notes.InsertCRM_Notes(typNote, typConnection))
        Dim typNext As cls_CRM_Notes = clsCRM_Notes.GetCRM_Notes(" WHERE [PreviousTaskID] = " & typNote.ID, typConnection)

        Assert.Equal("CN0001", clsCRM_Notes.GetCRM_Notes(typNote.ID, typConnection).TxnNo)
        ' CRM notes are numbered CN plus a four-digit counter, so the follow-on note gets the next
        ' number.
        Assert.Equal("CN0002", typNext.TxnNo)
        Assert.Equal(clsCRM_Notes.StatusID_Open(typConnection), typNext.StatusID)
        ' The new note's date and follow-up date are the old note's next due date.
        Assert.Equal(#2026-07-01#, typNext.TxnDate)
        Assert.Equal(#2026-07-01#, typNext.FollowupDate)
        ' Its next due date moves on by the interval: 2 weeks, so from the 1st to the 15th of that
        ' month.
        Assert.Equal(#2026-07-15#, typNext.NextDueDate)
        Assert.Equal("Jo", typNext.Contact)
        ' The contact is carried over, but the detail starts empty.
        Assert.Equal("", typNext.Detail)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NumbersThatMakeTheGivenSumAreFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' Only 3 + 7 makes 10 from this list, so exactly one combination comes back.
        Dim lstFound = New clsGetNumbersFromGivenSum().GetNumbersFromGivenSum(10D, New List(Of Decimal) From {3D, 7D}, typConnection)
        ' From 2, 5, 4 and 3, only 2 + 4 + 3 and 5 + 4 make 9; each combination keeps the numbers
        ' in list order.
        Dim lstThree = New clsGetNumbersFromGivenSum().GetNumbersFromGivenSum(9D, New List(Of Decimal) From {2D, 5D, 4D, 3D}, typConnection)

        Assert.Equal({"3,7"}, lstFound.Select(Function(l) String.Join(",", l)).ToArray())
        Assert.Equal({"2,4,3", "5,4"}, lstThree.Select(Function(l) String.Join(",", l)).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub EverySubLicenceLimitIsRead()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' NumField1 holds the mode (POS 2, WEB 1) and NumField2 the user limit (POS 5, WEB -3).
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [Active]) VALUES ('ICS_SUB_LICENSING', 'POS', 'Point of sale', 2, 5, 1), ('ICS_SUB_LICENSING', 'WEB', 'Web portal', 1, -3, 1)"))

        Dim lstLimits As List(Of clsSubLicensing.cls_ICSSublicenseInfo) = clsSubLicensing.GetSubLicenseUserLimits(typConnection)

        ' By mode; a negative limit counts as none.
        Assert.Equal({"WEB:0", "POS:5"}, lstLimits.Select(Function(x) x.Code & ":" & x.MaxUsers).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARecordIsFoundByItsDescriptionAlone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The STATE parameter is added with NSW, and its ID is kept to check the search result.
        Dim lID As Long = TestDatabase.AddParam(typConnection, "STATE", "NSW", 0)
        Dim lFound As Long, sCode As String = "", sDescription As String = "NSW"

        ' Searching by Description with an empty code fills lFound and sCode through their ByRef
        ' arguments from the matching Param row.
        Assert.True(New CommonGetDetails(typConnection).GenericGetDetails(lFound, sCode, sDescription, "", "", AdvancedTextBox.eSearchField.Description, "Param", "Code", "Description"))
        Assert.Equal(lID, lFound)
        Assert.Equal("NSW", sCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SupervisorSignsInOnlyWithTheFunctionOfTheLevel()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector
        Dim sPassword As String = "meg" & "ý" & "secret"
        ' The password goes through the global encryption object before it is stored, so
        ' SupervisorLogin has to apply the same encryption to what it is given.
        Mod_GlobalVariables.gEncryption.Encrypt(sPassword)
        Assert.True(dbc.ExecSQL("INSERT INTO [User] ([Username], [Name], [Password]) VALUES ('MEG', 'Meg Hart', @Password)", New Hashtable From {{"@Password", sPassword}}))
        Dim lUserID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [FunctionGroup] ([Code], [Description]) VALUES ('POSMGR', 'POS managers')"))
        Dim colParameters As New Hashtable From {{"@UserID", lUserID}, {"@GroupID", dbc.Identity}}
        Assert.True(dbc.ExecSQL("INSERT INTO [Function] ([Code], [Description]) VALUES ('mnuPOSManagerOverride', 'POS manager override'), ('mnuQATouchScreenSupervisor', 'QA supervisor')"))
        Assert.True(dbc.ExecSQL("INSERT INTO [UserGroup] ([Code]) VALUES ('STORE')"))
        colParameters.Add("@UserGroupID", dbc.Identity)
        Assert.True(dbc.ExecSQL("INSERT INTO [User_UserGroup] ([UserID], [UserGroupID]) VALUES (@UserID, @UserGroupID)", colParameters))
        Assert.True(dbc.ExecSQL("INSERT INTO [UserGroup_FunctionGroup] ([UserGroupID], [FunctionGroupID]) VALUES (@UserGroupID, @GroupID)", colParameters))
        ' Only the POS manager override function is put in the function group; the QA supervisor
        ' function exists but is not granted.
        Assert.True(dbc.ExecSQL("INSERT INTO [Function_FunctionGroup] ([FunctionID], [FunctionGroupID]) SELECT [ID], @GroupID FROM [Function] WHERE [Code] = 'mnuPOSManagerOverride'", colParameters))
        ' The connection's handler gets a security object for this user, through which the login
        ' checks functions.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, lUserID)
        Dim lConfirmedID As Long

        ' The username is given in lower case but stored in upper case, so the username match
        ' ignores case.
        Assert.True(clsUserAuthentication.SupervisorLogin("meg", "secret", EnumUserAuthenticationLevel.POSManager, lConfirmedID, typConnection))
        Assert.Equal(lUserID, lConfirmedID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The user holds no QA supervisor function, so that level is refused.
        Assert.False(clsUserAuthentication.SupervisorLogin("meg", "secret", EnumUserAuthenticationLevel.QualityAssuranceSupervisor, lConfirmedID, typConnection))
        ' A refused login also resets the confirmed user ID to 0.
        Assert.Equal(0L, lConfirmedID)
    End Sub

    <Fact>
    Public Sub AuditStandardMessageIsInsertedOnceAndFoundAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typMessage As New cls_AuditLog_StandardMessage With {.SourceEnum = 3, .ActionEnum = 2, .OldValue = "Open", .NewValue = "Closed", .DefaultDescription = "Status changed", .Description = "Status changed from Open to Closed"}

        ' With no matching row, the message is inserted and its new ID is returned.
        Dim lID As Long = clsAuditLog_StandardMessage.GetID_InsertIfNew(typConnection, typMessage)
        ' The second message carries only the key fields: source, action, old value and new value.
        Dim typAgain As New cls_AuditLog_StandardMessage With {.SourceEnum = 3, .ActionEnum = 2, .OldValue = "Open", .NewValue = "Closed"}

        Assert.True(lID > 0)
        Assert.Equal(lID, clsAuditLog_StandardMessage.GetID_InsertIfNew(typConnection, typAgain))
        ' A match fills the stored Description into the object passed in.
        Assert.Equal("Status changed from Open to Closed", typAgain.Description)
        ' The second call matched the existing row, so the table still holds a single message.
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [AuditLog_StandardMessage]").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
