''' <summary>Drivers' work diaries: a diary saved with its lines and pre-trip answers, on the stand-in database.</summary>
Public Class WorkDiaryTests

    ''' <summary>A time zone ten hours ahead of UTC, without daylight saving; returns its ID.</summary>
    Private Shared Function SeedTimeZone(ByVal typConnection As clsConnectionVars) As Long
        ' The zone has a fixed offset of 10 and DSTUsedFlag 0, so every conversion in the tests
        ' that use it moves times by exactly ten hours, whatever the day. Identity is read
        ' straight after the insert, so the ID of this row is what comes back.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TimeZone] ([Code], [Description], [TimeZoneID], [Offset], [DSTUsedFlag]) VALUES ('QLD', 'Brisbane', 'E. Australia Standard Time', 10, 0)"))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>
    ''' One insert call saves the diary, both lines and the pre-trip answer with its line. The
    ''' asserts then check the header fields, existence by day, the UTC storage of the earliest line
    ''' and that line's link to the answer.
    ''' </summary>
    <Fact>
    Public Sub SavedDiaryKeepsItsLinesInUtcLinkedToThePreTripAnswer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lTimeZoneID As Long = SeedTimeZone(typConnection)
        ' A driver row is inserted so the diary's DriverID matches a stored key, which
        ' IsExist_WorkDiary is later queried with.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Driver] ([EmployeeNo], [Name]) VALUES ('E042', 'Sam Jones')"))
        Dim lDriverID As Long = dbc.Identity

        ' DiaryDate and the line times are given in the zone's local time, not UTC.
        Dim typDiary As New cls_TMS_WorkDiary With {.DriverID = lDriverID, .DiaryDate = #2026-03-02#, .TimeZoneID = lTimeZoneID, .Notes = "Brisbane run", .TotalWorkHours = 6}
        typDiary.DiaryLines.Add(New cls_TMS_WorkDiaryLine With {.LineTime = #2026-03-02 06:00#, .Location = "Depot", .WorkingFlag = 1, .RegistrationNo = "ABC123"})
        typDiary.DiaryLines.Add(New cls_TMS_WorkDiaryLine With {.LineTime = #2026-03-02 12:00#, .Location = "Gympie", .WorkingFlag = 0})
        ' The answer carries the same 06:00 time as the first line, and the asserts below expect
        ' that line to carry this answer's ID after the save.
        Dim typAnswer As New cls_TMS_PreTripAnswer With {.AnswerTime = #2026-03-02 06:00#, .QuestionSetID = 3}
        typAnswer.AnswerLines.Add(New cls_TMS_PreTripAnswerLine With {.LineNo = 1, .QuestionID = 7, .AnswerValue = 1})
        typDiary.PreTripAnswers.Add(typAnswer)

        ' The insert writes the generated keys back onto typDiary and typAnswer. The reads below
        ' depend on those in-place IDs.
        Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typDiary, typConnection))
        Dim typRead As cls_TMS_WorkDiary = clsWorkDiary.GetTMS_WorkDiary(typDiary.ID, typConnection)

        Assert.Equal("Brisbane run", typRead.Notes)
        Assert.Equal(6.0, typRead.TotalWorkHours)
        ' Existence is checked by driver and day with an empty second argument. The saved day is
        ' found and the following day is not.
        Assert.True(clsWorkDiary.IsExist_WorkDiary(lDriverID, "", #2026-03-02#, typConnection))
        Assert.False(clsWorkDiary.IsExist_WorkDiary(lDriverID, "", #2026-03-03#, typConnection))
        ' Lines are stored in UTC: 06:00 in Brisbane is 20:00 the day before.
        Dim typFirst As cls_TMS_WorkDiaryLine = clsWorkDiaryLine.GetTMS_WorkDiaryLine(" WHERE [WorkDiaryID] = " & typDiary.ID & " ORDER BY [LineTime]", typConnection, True)
        ' The trailing True in the read above returns LineTime as stored, without converting back.
        ' Worked through: 06:00 local less the 10-hour offset gives 20:00 on the previous day.
        Assert.Equal(#2026-03-01 20:00#, typFirst.LineTime)
        Assert.Equal("Depot", typFirst.Location)
        ' A positive ID on the caller's own answer object shows the insert set it in place.
        Assert.True(typAnswer.ID > 0)
        Assert.Equal(typAnswer.ID, typFirst.PreTripAnswerID)
        ' Exactly one answer line is stored under that answer.
        Assert.Equal(1L, CLng(dbc.GetDataSet("SELECT COUNT(*) FROM [TMS_PreTripAnswerLine] WHERE [PreTripAnswerID] = " & typAnswer.ID).Tables(0).Rows(0)(0)))
        ' An empty message history means the handler logged nothing during the save and the reads.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UpdatedDiaryReplacesItsPreTripAnswers()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim typDiary As New cls_TMS_WorkDiary With {.DriverID = 1, .DiaryDate = #2026-03-02#, .TimeZoneID = SeedTimeZone(typConnection)}
        typDiary.DiaryLines.Add(New cls_TMS_WorkDiaryLine With {.LineTime = #2026-03-02 06:00#, .Location = "Depot", .WorkingFlag = 1})
        Dim typAnswer As New cls_TMS_PreTripAnswer With {.AnswerTime = #2026-03-02 06:00#, .QuestionSetID = 3}
        typAnswer.AnswerLines.Add(New cls_TMS_PreTripAnswerLine With {.LineNo = 1, .QuestionID = 7, .AnswerValue = 1})
        typDiary.PreTripAnswers.Add(typAnswer)
        Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typDiary, typConnection))
        ' The first ID is kept because the update writes a new ID onto this same answer object.
        Dim lFirstAnswerID As Long = typAnswer.ID

        ' Saving again (with the line's ID, as a caller that loaded the diary has it) deletes the
        ' answers linked through the diary's lines and writes them anew.
        typDiary.DiaryLines(0).ID = clsWorkDiaryLine.GetTMS_WorkDiaryLine(" WHERE [WorkDiaryID] = " & typDiary.ID, typConnection, True).ID
        ' Changing the value to 0 lets the check below tell the rewritten answer line from the
        ' original one.
        typAnswer.AnswerLines(0).AnswerValue = 0
        Assert.True(clsWorkDiary.UpdateTMS_WorkDiary(typDiary, typConnection))

        ' A different ID shows the answer row was deleted and inserted again rather than updated
        ' in place.
        Assert.NotEqual(lFirstAnswerID, typAnswer.ID)
        ' A single answer and a single answer line in the whole tables show the old rows were
        ' removed, not left beside the new ones.
        Assert.Equal(1L, CLng(dbc.GetDataSet("SELECT COUNT(*) FROM [TMS_PreTripAnswer]").Tables(0).Rows(0)(0)))
        Assert.Equal(0L, CLng(dbc.GetDataSet("SELECT [AnswerValue] FROM [TMS_PreTripAnswerLine] WHERE [PreTripAnswerID] = " & typAnswer.ID).Tables(0).Rows(0)(0)))
        Assert.Equal(1L, CLng(dbc.GetDataSet("SELECT COUNT(*) FROM [TMS_PreTripAnswerLine]").Tables(0).Rows(0)(0)))
        ' The diary line now points at the new answer rather than the deleted one.
        Assert.Equal(typAnswer.ID, clsWorkDiaryLine.GetTMS_WorkDiaryLine(" WHERE [WorkDiaryID] = " & typDiary.ID, typConnection, True).PreTripAnswerID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DiaryLinesAreReadInTheDiarysLocalTime()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typDiary As New cls_TMS_WorkDiary With {.DriverID = 1, .DiaryDate = #2026-03-02#, .TimeZoneID = SeedTimeZone(typConnection)}
        typDiary.DiaryLines.Add(New cls_TMS_WorkDiaryLine With {.LineTime = #2026-03-02 06:00#, .Location = "Depot", .WorkingFlag = 1})
        Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typDiary, typConnection))

        ' Without the third argument the line time is converted into the diary's zone. The stored
        ' 20:00 of the previous day plus ten hours gives back 06:00.
        Dim typLine As cls_TMS_WorkDiaryLine = clsWorkDiaryLine.GetTMS_WorkDiaryLine(" WHERE [WorkDiaryID] = " & typDiary.ID, typConnection)

        Assert.Equal(#2026-03-02 06:00#, typLine.LineTime)
        Assert.Equal("Depot", typLine.Location)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TimeZoneWithDaylightSavingConvertsLocalTimes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The process keeps each time zone it has read by its ID (clsTimeZone's cache), so this test's zones are numbered past
        ' those other tests' databases give out.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TimeZone] ([ID], [Code]) VALUES (@ID, 'SPARE')", New Hashtable From {{"@ID", 9000}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("DELETE FROM [TimeZone] WHERE [ID] = @ID", New Hashtable From {{"@ID", 9000}}))
        ' Sydney: ten hours ahead, one more in its summer; Perth: eight hours ahead all year.
        Dim typSydney As New cls_TimeZone With {.Code = "NSW", .Description = "Sydney", .TimeZoneID = "AUS Eastern Standard Time", .Offset = 10, .DSTUsedFlag = DBConnector.YesNoType.Yes}
        ' The January time checked below falls inside this period, so the offset is 11. The June
        ' time falls after EndDate, so the offset is 10.
        typSydney.DSTDates.Add(New cls_TimeZoneDSTDate With {.StartDate = #2025-10-05 02:00#, .EndDate = #2026-04-05 03:00#})
        Assert.True(clsTimeZone.InsertTimeZone(typSydney, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim typPerth As New cls_TimeZone With {.Code = "WA", .Description = "Perth", .TimeZoneID = "W. Australia Standard Time", .Offset = 8}
        ' Perth is given neither the DST flag nor any DST dates, so its offset stays at 8 all
        ' year.
        Assert.True(clsTimeZone.InsertTimeZone(typPerth, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' Sydney's one DST row is read back from the database with its start time unchanged.
        Assert.Equal(#2025-10-05 02:00#, Assert.Single(clsTimeZone.GetTimeZone(typSydney.ID, False, typConnection).DSTDates).StartDate)
        ' The code is looked for on zones other than the given ID. Against Perth's ID it finds
        ' Sydney's NSW, while against Sydney's own ID it finds nothing, so a zone can be saved
        ' again under its own code.
        Assert.True(clsTimeZone.IsExist_TimeZone("NSW", typPerth.ID, typConnection))
        Assert.False(clsTimeZone.IsExist_TimeZone("NSW", typSydney.ID, typConnection))
        ' Noon in Sydney's summer is 01:00 UTC; in its winter, 02:00 UTC is noon.
        Assert.Equal(#2026-01-15 01:00#, clsTimeZone.GetDateInUTC(#2026-01-15 12:00#, typSydney.ID, typConnection))
        ' Worked through: 02:00 plus the winter offset of 10 hours gives 12:00, since June is past
        ' the DST row's end.
        Assert.Equal(#2026-06-15 12:00#, clsTimeZone.GetFromUTCDate(#2026-06-15 02:00#, typSydney.ID, typConnection))
        ' Noon in Sydney's summer is 09:00 in Perth, 10:00 in its winter.
        Assert.Equal(#2026-01-15 09:00#, clsTimeZone.ConvertDate(#2026-01-15 12:00#, typSydney.ID, typPerth.ID, typConnection))
        Assert.Equal(#2026-06-15 10:00#, clsTimeZone.ConvertDate(#2026-06-15 12:00#, typSydney.ID, typPerth.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
