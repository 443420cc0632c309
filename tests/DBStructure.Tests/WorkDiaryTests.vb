''' <summary>Drivers' work diaries: a diary saved with its lines and pre-trip answers, on the stand-in database.</summary>
Public Class WorkDiaryTests

    ''' <summary>A time zone ten hours ahead of UTC, without daylight saving; returns its ID.</summary>
    Private Shared Function SeedTimeZone(ByVal typConnection As clsConnectionVars) As Long
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TimeZone] ([Code], [Description], [TimeZoneID], [Offset], [DSTUsedFlag]) VALUES ('QLD', 'Brisbane', 'E. Australia Standard Time', 10, 0)"))
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub SavedDiaryKeepsItsLinesInUtcLinkedToThePreTripAnswer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lTimeZoneID As Long = SeedTimeZone(typConnection)
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Driver] ([EmployeeNo], [Name]) VALUES ('E042', 'Sam Jones')"))
        Dim lDriverID As Long = dbc.Identity

        Dim typDiary As New cls_TMS_WorkDiary With {.DriverID = lDriverID, .DiaryDate = #2026-03-02#, .TimeZoneID = lTimeZoneID, .Notes = "Brisbane run", .TotalWorkHours = 6}
        typDiary.DiaryLines.Add(New cls_TMS_WorkDiaryLine With {.LineTime = #2026-03-02 06:00#, .Location = "Depot", .WorkingFlag = 1, .RegistrationNo = "ABC123"})
        typDiary.DiaryLines.Add(New cls_TMS_WorkDiaryLine With {.LineTime = #2026-03-02 12:00#, .Location = "Gympie", .WorkingFlag = 0})
        Dim typAnswer As New cls_TMS_PreTripAnswer With {.AnswerTime = #2026-03-02 06:00#, .QuestionSetID = 3}
        typAnswer.AnswerLines.Add(New cls_TMS_PreTripAnswerLine With {.LineNo = 1, .QuestionID = 7, .AnswerValue = 1})
        typDiary.PreTripAnswers.Add(typAnswer)

        Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typDiary, typConnection))
        Dim typRead As cls_TMS_WorkDiary = clsWorkDiary.GetTMS_WorkDiary(typDiary.ID, typConnection)

        Assert.Equal("Brisbane run", typRead.Notes)
        Assert.Equal(6.0, typRead.TotalWorkHours)
        Assert.True(clsWorkDiary.IsExist_WorkDiary(lDriverID, "", #2026-03-02#, typConnection))
        Assert.False(clsWorkDiary.IsExist_WorkDiary(lDriverID, "", #2026-03-03#, typConnection))
        ' Lines are stored in UTC: 06:00 in Brisbane is 20:00 the day before.
        Dim typFirst As cls_TMS_WorkDiaryLine = clsWorkDiaryLine.GetTMS_WorkDiaryLine(" WHERE [WorkDiaryID] = " & typDiary.ID & " ORDER BY [LineTime]", typConnection, True)
        Assert.Equal(#2026-03-01 20:00#, typFirst.LineTime)
        Assert.Equal("Depot", typFirst.Location)
        Assert.True(typAnswer.ID > 0)
        Assert.Equal(typAnswer.ID, typFirst.PreTripAnswerID)
        Assert.Equal(1L, CLng(dbc.GetDataSet("SELECT COUNT(*) FROM [TMS_PreTripAnswerLine] WHERE [PreTripAnswerID] = " & typAnswer.ID).Tables(0).Rows(0)(0)))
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
        Dim lFirstAnswerID As Long = typAnswer.ID

        ' Saving again (with the line's ID, as a caller that loaded the diary has it) deletes the
        ' answers linked through the diary's lines and writes them anew.
        typDiary.DiaryLines(0).ID = clsWorkDiaryLine.GetTMS_WorkDiaryLine(" WHERE [WorkDiaryID] = " & typDiary.ID, typConnection, True).ID
        typAnswer.AnswerLines(0).AnswerValue = 0
        Assert.True(clsWorkDiary.UpdateTMS_WorkDiary(typDiary, typConnection))

        Assert.NotEqual(lFirstAnswerID, typAnswer.ID)
        Assert.Equal(1L, CLng(dbc.GetDataSet("SELECT COUNT(*) FROM [TMS_PreTripAnswer]").Tables(0).Rows(0)(0)))
        Assert.Equal(0L, CLng(dbc.GetDataSet("SELECT [AnswerValue] FROM [TMS_PreTripAnswerLine] WHERE [PreTripAnswerID] = " & typAnswer.ID).Tables(0).Rows(0)(0)))
        Assert.Equal(1L, CLng(dbc.GetDataSet("SELECT COUNT(*) FROM [TMS_PreTripAnswerLine]").Tables(0).Rows(0)(0)))
        Assert.Equal(typAnswer.ID, clsWorkDiaryLine.GetTMS_WorkDiaryLine(" WHERE [WorkDiaryID] = " & typDiary.ID, typConnection, True).PreTripAnswerID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DiaryLinesAreReadInTheDiarysLocalTime()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typDiary As New cls_TMS_WorkDiary With {.DriverID = 1, .DiaryDate = #2026-03-02#, .TimeZoneID = SeedTimeZone(typConnection)}
        typDiary.DiaryLines.Add(New cls_TMS_WorkDiaryLine With {.LineTime = #2026-03-02 06:00#, .Location = "Depot", .WorkingFlag = 1})
        Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typDiary, typConnection))

        Dim typLine As cls_TMS_WorkDiaryLine = clsWorkDiaryLine.GetTMS_WorkDiaryLine(" WHERE [WorkDiaryID] = " & typDiary.ID, typConnection)

        Assert.Equal(#2026-03-02 06:00#, typLine.LineTime)
        Assert.Equal("Depot", typLine.Location)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
