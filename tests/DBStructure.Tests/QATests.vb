' Tests the quality-assurance data classes against a database opened afresh by
' TestDatabase.Connect in every test. Each test seeds rows with the shared helpers below or with
' direct SQL on the connector, saves objects through the QA classes, and then reads them back
' through the same classes or with plain SELECTs. The inserts put new IDs onto the objects passed
' in, and later steps in the same test depend on those IDs. Every test ends by asserting that the
' connection's handler has an empty message history.
Imports DBConnector

''' <summary>Quality assurance: questions, question sets, answers, properties, lab tests and positive release, on the stand-in database.</summary>
Public Class QATests

    ''' <summary>Inserts a product row with the given code and returns its ID.</summary>
    Private Shared Function SeedProduct(typConnection As clsConnectionVars, sCode As String) As Long
        ' One parameter fills both Code and LongDescription, so a seeded product's description
        ' equals its code, e.g. "RESIN".
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}}))
        ' Identity is read straight after the insert, before any other statement on this
        ' connection, so it is this product row's ID.
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>Saves a yes/no question with the given code and returns it.</summary>
    Friend Shared Function SaveQuestion(typConnection As clsConnectionVars, sCode As String) As cls_QA_Question
        ' The question text is the code plus "?", so "LIDS" gives "LIDS?"; later asserts compare
        ' against exactly that text.
        Dim typQuestion As New cls_QA_Question With {.Code = sCode, .Question = sCode & "?", .AnswerType = 1, .AnswerRequiredFlag = YesNoType.Yes}
        ' Callers use the returned object's ID for set lines and answer lines, so the insert has
        ' to leave that ID on typQuestion.
        Assert.True(clsQA_Question.InsertQA_Question(typQuestion, typConnection))
        Return typQuestion
    End Function

    <Fact>
    Public Sub SavedQuestionKeepsItsOptionsAndItsCode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AnswerType 3 is used here with a list of options, unlike the yes/no type 1 used by
        ' SaveQuestion.
        Dim typQuestion As New cls_QA_Question With {.Code = "LIDS", .Question = "Are the lids on?", .AnswerType = 3, .IncorrectPrompt = "Fit the lids"}
        ' One option is flagged correct and the other incorrect, so both flag columns are written
        ' and read.
        typQuestion.MultipleChoiceLines.Add(New cls_QA_QuestionMultipleChoice With {.DisplayOrder = 1, .OptionText = "All", .CorrectFlag = 1})
        typQuestion.MultipleChoiceLines.Add(New cls_QA_QuestionMultipleChoice With {.DisplayOrder = 2, .OptionText = "Some", .IncorrectFlag = 1})

        Assert.True(clsQA_Question.InsertQA_Question(typQuestion, typConnection))
        ' Index 1 is "Some", so only "All" is left when the update rewrites the options.
        typQuestion.MultipleChoiceLines.RemoveAt(1)
        typQuestion.Question = "Are all the lids on?"
        Assert.True(clsQA_Question.UpdateQA_Question(typQuestion, typConnection))
        Dim typRead As cls_QA_Question = clsQA_Question.GetQA_Question(typQuestion.ID, typConnection)

        Assert.Equal("Are all the lids on?", typRead.Question)
        Assert.Equal("Fit the lids", typRead.IncorrectPrompt)
        ' The update writes the options afresh: only the one left remains.
        Assert.Equal(1, typRead.MultipleChoiceLines.Count)
        Assert.Equal("All", typRead.MultipleChoiceLines(0).OptionText)
        ' The remaining option is tied to the question's own ID, which the insert set.
        Assert.Equal(typQuestion.ID, typRead.MultipleChoiceLines(0).QuestionID)
        ' The second argument is an ID to leave out of the check: 0 leaves none out, so the saved
        ' code is found.
        Assert.True(clsQA_Question.IsExist_QA_Question("LIDS", 0, typConnection))
        ' Leaving out the question's own ID means no other question holds "LIDS", so an edited
        ' question does not clash with itself.
        Assert.False(clsQA_Question.IsExist_QA_Question("LIDS", typQuestion.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OptionOfAQuestionIsUpdatedOnItsOwnAndOfferedInTheDropDown()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typQuestion As New cls_QA_Question With {.Code = "LIDS", .Question = "Are the lids on?", .AnswerType = 3}
        typQuestion.MultipleChoiceLines.Add(New cls_QA_QuestionMultipleChoice With {.DisplayOrder = 1, .OptionText = "All", .CorrectFlag = 1})
        typQuestion.MultipleChoiceLines.Add(New cls_QA_QuestionMultipleChoice With {.DisplayOrder = 2, .OptionText = "Some", .IncorrectFlag = 1})
        Assert.True(clsQA_Question.InsertQA_Question(typQuestion, typConnection))
        ' The option's ID is set only in the database, so the option is read back; Single fails
        ' the test unless exactly one option reads "Some".
        Dim typSome As cls_QA_QuestionMultipleChoice = clsQAQuestionMultipleChoice.GetAllMultipleChoiceOptions(typQuestion.ID, typConnection).Single(Function(o) o.OptionText = "Some")
        typSome.OptionText = "None"

        ' Only the option row is updated; the question itself is not saved again.
        Assert.True(clsQAQuestionMultipleChoice.UpdateQA_QuestionMultipleChoice(typSome, typConnection))

        Assert.Equal("None", clsQAQuestionMultipleChoice.GetQA_QuestionMultipleChoice(typSome.ID, typConnection).OptionText)
        Dim cboOptions As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
        ' The options are loaded into a DevExpress combo repository item, as a drop-down would
        ' show them.
        clsQAQuestionMultipleChoice.LoadMultipleChoiceOptions(typQuestion.ID, cboOptions, typConnection)
        ' Items are sorted before comparing, because the test does not rely on the order in which
        ' they load.
        Assert.Equal({"All", "None"}, cboOptions.Items.Cast(Of Object).Select(Function(o) o.ToString).OrderBy(Function(o) o).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub QuestionSetListsItsQuestionsAndIsTheOnlyDefaultForItsType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLids As cls_QA_Question = SaveQuestion(typConnection, "LIDS")
        Dim typLabels As cls_QA_Question = SaveQuestion(typConnection, "LABELS")
        ' The first set is saved as the default for the shift-start reference type, and its two
        ' lines point at two saved questions.
        Dim typFirst As New cls_QA_QuestionSet With {.Code = "START", .Description = "Start of shift", .ReferenceTypeID = eQA_ReferenceType.WorkCentreShiftStart, .IsDefaultForType = True}
        typFirst.Lines.Add(New cls_QA_QuestionSetLine With {.LineNo = 1, .QuestionID = typLids.ID})
        typFirst.Lines.Add(New cls_QA_QuestionSetLine With {.LineNo = 2, .QuestionID = typLabels.ID})
        Assert.True(clsQA_QuestionSet.InsertQA_QuestionSet(typFirst, typConnection))
        ' A second set of the same reference type also asks to be the default.
        Dim typSecond As New cls_QA_QuestionSet With {.Code = "START2", .Description = "Start of shift, short", .ReferenceTypeID = eQA_ReferenceType.WorkCentreShiftStart, .IsDefaultForType = True}
        typSecond.Lines.Add(New cls_QA_QuestionSetLine With {.LineNo = 1, .QuestionID = typLids.ID})

        Assert.True(clsQA_QuestionSet.InsertQA_QuestionSet(typSecond, typConnection))

        ' The newer default takes the type over from the first set, which keeps its questions.
        Assert.False(clsQA_QuestionSet.GetQA_QuestionSet(typFirst.ID, typConnection).IsDefaultForType)
        Assert.True(clsQA_QuestionSet.GetQA_QuestionSet(typSecond.ID, typConnection).IsDefaultForType)
        ' The questions are read for the first set, to show that losing the default flag left its
        ' lines in place.
        Dim dtQuestions As DataTable = clsQA_QuestionSet.GetQA_QuestionSetQuestions(typFirst.ID, typConnection).Tables(0)
        Assert.Equal(2, dtQuestions.Rows.Count)
        Assert.Equal({"LIDS?", "LABELS?"}, dtQuestions.Rows.Cast(Of DataRow).OrderBy(Function(r) CInt(r("LineNo"))).Select(Function(r) r("Question").ToString).ToArray)
        ' "START" belongs to the first set, so it is still found when the second set's ID is left
        ' out of the check.
        Assert.True(clsQA_QuestionSet.IsExist_QA_QuestionSet("START", typSecond.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardAnswersAreSavedWithTheirLinesAndLogged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLids As cls_QA_Question = SaveQuestion(typConnection, "LIDS")
        ' The batch card, product, work centre, shift, question set and supervisor IDs are plain
        ' numbers with no rows seeded for them.
        Dim typAnswer As New cls_FML_QAAnswer With {.ReferenceType = eQA_ReferenceType.BatchCardStart, .BatchCardID = 5, .ProductID = 6, .WorkCentreID = 7, .ShiftID = 8,
                                                   .QuestionSetID = 3, .AnswerDate = #3/2/2027 7:00:00 AM#, .SupervisorSignID = 12}

        Assert.True(clsFMLQAAnswer.InsertFML_QAAnswer(typAnswer, typConnection))
        ' The line points at the header through the ID that InsertFML_QAAnswer put on typAnswer.
        Dim typLine As New cls_FML_QAAnswerLine With {.FML_QAAnswerID = typAnswer.ID, .QuestionID = typLids.ID, .Question = typLids.Question, .AnswerType = 1, .AnswerText = "Yes", .AnswerNumber = 1}
        Assert.True(clsFMLQAAnswerLine.InsertFML_QAAnswerLine(typLine, typConnection))

        Dim typRead As cls_FML_QAAnswer = clsFMLQAAnswer.GetFML_QAAnswer(typAnswer.ID, typConnection)
        Assert.Equal(5L, typRead.BatchCardID)
        Assert.Equal(#3/2/2027 7:00:00 AM#, typRead.AnswerDate)
        ' The filter is passed as a literal WHERE clause built from the header's numeric ID.
        Dim lstLines As List(Of cls_FML_QAAnswerLine) = clsFMLQAAnswerLine.GetFML_QAAnswerLines(" WHERE [FML_QAAnswerID] = " & typAnswer.ID, typConnection)
        Assert.Equal(1, lstLines.Count)
        Assert.Equal("Yes", lstLines(0).AnswerText)
        ' One answer is listed under question set 3, the set named in the header.
        Assert.Equal(1, clsQA_QuestionSet.GetQA_QuestionSet_FML_QAAnswers(3, typConnection).Tables(0).Rows.Count)
        ' Created and supervisor-signed for the header, created for the line.
        Dim dtLog As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ReferenceID], [UpdateUserID] FROM [UserUpdateLog] ORDER BY [ID]").Tables(0)
        ' Three log rows in ID order: the header's creation, its supervisor sign-off, then the
        ' line's creation.
        Assert.Equal(3, dtLog.Rows.Count)
        ' The second row is the sign-off, logged under SupervisorSignID 12 instead of the creating
        ' user.
        Assert.Equal(12L, CLng(dtLog.Rows(1)("UpdateUserID")))
        ' The third row refers to the answer line, by the ID its insert set.
        Assert.Equal(typLine.ID, CLng(dtLog.Rows(2)("ReferenceID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Saves a master property (a QA characteristic such as viscosity) in the category Liquid and returns its ID, read as its caller reads it.</summary>
    Friend Shared Function SaveMasterProperty(typConnection As clsConnectionVars, sProperty As String, dDisplayOrder As Double) As Long
        ' A category parameter named "Liquid" is added on every call, and its ID becomes the
        ' property's CategoryPID.
        Dim lCategoryID As Long = TestDatabase.AddParam(typConnection, "QA_PROPERTY_CATEGORY_GROUP", "Liquid", 0)
        ' The description is the property name plus " at 25C", so "Viscosity" gives "Viscosity at
        ' 25C".
        Dim typProperty As New cls_QA_MasterProperties With {.SectionText = "Physical", .CategoryText = "Liquid", .CategoryPID = lCategoryID, .Property = sProperty, .Description = sProperty & " at 25C", .DisplayOrder = dDisplayOrder}
        Assert.True(clsQAMasterProperties.InsertQA_MasterProperties(typProperty, typConnection))
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub PropertySetListsItsMasterProperties()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lViscosityID As Long = SaveMasterProperty(typConnection, "Viscosity", 1)
        Dim lDensityID As Long = SaveMasterProperty(typConnection, "Density", 2)
        Dim typSet As New cls_QA_PropertySet With {.Code = "PAINT", .Description = "Paint properties"}
        ' Each set line refers to a master property only by the ID that SaveMasterProperty
        ' returned.
        typSet.Lines.Add(New cls_QA_PropertySetLine With {.LineNo = 1, .MasterPropertyID = lViscosityID, .DisplayOrder = 1})
        typSet.Lines.Add(New cls_QA_PropertySetLine With {.LineNo = 2, .MasterPropertyID = lDensityID, .DisplayOrder = 2})

        Assert.True(clsQA_PropertySet.InsertQA_PropertySet(typSet, typConnection))
        Dim typRead As cls_QA_PropertySet = clsQA_PropertySet.GetQA_PropertySet(typSet.ID, typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal("Paint properties", typRead.Description)
        Assert.Equal(2, typRead.Lines.Count)
        ' _Property is the master property's name as read back with each line; the names are
        ' sorted before comparing.
        Assert.Equal({"Density", "Viscosity"}, typRead.Lines.Select(Function(l) l._Property).OrderBy(Function(s) s).ToArray)
        ' The master property is read back by the ID taken from Identity after its insert.
        Assert.Equal("Viscosity at 25C", clsQAMasterProperties.GetQA_MasterProperties(lViscosityID, typConnection).Description)
        ' The new set's code is found when no ID is left out of the check.
        Assert.True(clsQA_PropertySet.IsExist_QA_PropertySet("PAINT", 0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PropertyValuesAreKeptPerProductAndItsOnlySupplier()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long = SeedProduct(typConnection, "RESIN")
        Dim lViscosityID As Long = SaveMasterProperty(typConnection, "Viscosity", 1)
        ' The product gets exactly one supplier link, supplier 9, marked active, so the product
        ' has only one supplier.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_SupplierProduct] ([ProductID], [SupplierID], [Active], [ProductCode]) VALUES (@ProductID, 9, 1, 'R-9')", New Hashtable From {{"@ProductID", lResin}}))
        Dim typValue As New cls_QA_PropertyValue With {.ProductID = lResin, .SupplierID = 9}
        typValue.Lines.Add(New cls_QA_PropertyValueLine With {.LineNo = 1, .MasterPropertyID = lViscosityID, .ValueNumber = 420, .ValueText = "420 cP"})

        Assert.True(clsQA_PropertyValue.SaveQAPropertyValue(typValue, typConnection))
        ' Saved again for the same product, supplier and (no) batch: the row is updated, not added.
        typValue.ID = 0
        typValue.Lines(0).ValueNumber = 450
        Assert.True(clsQA_PropertyValue.SaveQAPropertyValue(typValue, typConnection))

        ' Looked up without a supplier, the product's only supplier is found.
        Dim typRead As cls_QA_PropertyValue = clsQA_PropertyValue.GetQA_PropertyValue(lResin, 0, True, typConnection)
        ' No supplier was passed in, yet supplier 9 comes back from the product's single supplier
        ' link.
        Assert.Equal(9L, typRead.SupplierID)
        Assert.Equal(1, typRead.Lines.Count)
        ' The value from the second save, 450, replaced the first one, 420.
        Assert.Equal(450.0, typRead.Lines(0).ValueNumber)
        ' The table holds exactly one row after the two saves.
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [QA_PropertyValue]").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProductLabTestsAreListedAndCleared()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long = SeedProduct(typConnection, "RESIN")
        ' The lab tests are parameters of the "QAPL" group, and their IDs serve as LabTestID.
        Dim lViscosityTestID As Long = TestDatabase.AddParam(typConnection, "QAPL", "VISC", 0)
        Dim lColourTestID As Long = TestDatabase.AddParam(typConnection, "QAPL", "COLOUR", 0)
        Assert.True(clsQA_ProductLabTest.InsertQA_ProductLabTest(New cls_QA_ProductLabTest With {.ProductID = lResin, .LabTestID = lViscosityTestID}, typConnection))
        Assert.True(clsQA_ProductLabTest.InsertQA_ProductLabTest(New cls_QA_ProductLabTest With {.ProductID = lResin, .LabTestID = lColourTestID}, typConnection))

        Dim dtTests As DataTable = clsQA_ProductLabTest.GetProductLabTestDetail(lResin, typConnection).Tables(0)
        ' Code comes from the lab-test parameter joined in, and is sorted before comparing.
        Assert.Equal({"COLOUR", "VISC"}, dtTests.Rows.Cast(Of DataRow).Select(Function(r) r("Code").ToString).OrderBy(Function(s) s).ToArray)
        ' The delete takes the product ID and clears every lab test of that product at once, as
        ' the empty list below shows.
        Assert.True(clsQA_ProductLabTest.DeleteQA_ProductLabTest(lResin, typConnection))
        Assert.Equal(0, clsQA_ProductLabTest.GetProductLabTestDetail(lResin, typConnection).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PositiveReleaseIsSavedAndReleased()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        ' The header is inserted first with Released left at its default.
        Dim typRelease As New cls_FML_PositiveReleaseHeader With {.ProductID = lPaint, .SerialBatch = "B0001", .MfgDate = #3/1/2027#, .UseByDate = #3/1/2029#, .CustomerOrderNo = "PO-77"}

        Assert.True(clsFMLPositiveReleaseHeader.InsertFML_PositiveReleaseHeader(typRelease, typConnection))
        ' Released is set only afterwards, so the update is what has to write it.
        typRelease.Released = YesNoType.Yes
        Assert.True(clsFMLPositiveReleaseHeader.UpdateFML_PositiveReleaseHeader(typRelease, typConnection))
        Dim typRead As cls_FML_PositiveReleaseHeader = clsFMLPositiveReleaseHeader.GetFML_PositiveReleaseHeader(typRelease.ID, typConnection)

        Assert.Equal("B0001", typRead.SerialBatch)
        Assert.Equal(#3/1/2029#, typRead.UseByDate)
        Assert.Equal(YesNoType.Yes, typRead.Released)
        Assert.Equal("PO-77", typRead.CustomerOrderNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WorkDiaryAnswersAreSavedAsQAAnswersWithTheirLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The time zone has an offset of 10 hours and DSTUsedFlag 0, and its Identity becomes the
        ' diary's TimeZoneID.
        Assert.True(dbc.ExecSQL("INSERT INTO [TimeZone] ([Code], [Description], [TimeZoneID], [Offset], [DSTUsedFlag]) VALUES ('QLD', 'Brisbane', 'E. Australia Standard Time', 10, 0)"))
        Dim typDiary As New cls_TMS_WorkDiary With {.DriverID = 1, .DiaryDate = #2026-03-02#, .TimeZoneID = dbc.Identity}
        typDiary.DiaryLines.Add(New cls_TMS_WorkDiaryLine With {.LineTime = #2026-03-02 06:00#, .Location = "Depot", .WorkingFlag = 1})
        Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typDiary, typConnection))
        ' The stored line's ID is copied onto the in-memory line, so both refer to the same
        ' database row.
        typDiary.DiaryLines(0).ID = clsWorkDiaryLine.GetTMS_WorkDiaryLine(" WHERE [WorkDiaryID] = " & typDiary.ID, typConnection, True).ID
        ' QuestionSetID 3 and VehicleTypeID 4 are plain numbers; no rows are seeded for them.
        Dim typAnswer As New cls_TMS_PreTripAnswer With {.AnswerTime = #2026-03-02 06:00#, .QuestionSetID = 3, .VehicleTypeID = 4}
        typAnswer.AnswerLines.Add(New cls_TMS_PreTripAnswerLine With {.LineNo = 1, .QuestionID = 7, .AnswerValue = 1, .GPSAnswerValue = 2})
        typDiary.PreTripAnswers.Add(typAnswer)

        ' Saved twice, as a caller saving the diary again does: the answers are replaced.
        For iPass As Integer = 1 To 2
            ' Each pass runs in its own transaction. The answers are saved before the diary lines,
            ' because the lines carry the answer's ID, which is known only once the answer has
            ' been saved.
            Assert.True(dbc.BeginTransaction())
            Assert.True(clsQA_Answer.SaveQA_Answers(typDiary, typConnection))
            Assert.True(clsWorkDiaryLine.SaveWorkDiaryLines(typDiary, typConnection))
            Assert.True(dbc.CommitTransaction())
        Next

        ' After both passes the diary line points at the answer's ID.
        Assert.Equal(typAnswer.ID, typDiary.DiaryLines(0).PreTripAnswerID)
        Dim dtAnswer As DataTable = dbc.GetDataSet("SELECT [ID], [QuestionSetID], [VehicleTypeID], [AnswerTime] FROM [QA_Answer]").Tables(0)
        ' Two saves still leave a single answer row.
        Assert.Equal(1, dtAnswer.Rows.Count)
        Assert.Equal(typAnswer.ID, CLng(dtAnswer.Rows(0)("ID")))
        Assert.Equal(4L, CLng(dtAnswer.Rows(0)("VehicleTypeID")))
        ' Stored in UTC: 06:00 in Brisbane is 20:00 the day before.
        Assert.Equal(#2026-03-01 20:00#, CDate(dtAnswer.Rows(0)("AnswerTime")))
        ' The answer line is stored under the answer's ID, GPSAnswerValue included.
        Dim dtLines As DataTable = dbc.GetDataSet("SELECT [PreTripAnswerID], [QuestionID], [GPSAnswerValue] FROM [QA_AnswerLine]").Tables(0)
        Assert.Equal(1, dtLines.Rows.Count)
        Assert.Equal(typAnswer.ID, CLng(dtLines.Rows(0)("PreTripAnswerID")))
        Assert.Equal(2L, CLng(dtLines.Rows(0)("GPSAnswerValue")))
        ' Reading the line back from the database shows the same link that the in-memory line
        ' holds.
        Assert.Equal(typAnswer.ID, clsWorkDiaryLine.GetTMS_WorkDiaryLine(" WHERE [WorkDiaryID] = " & typDiary.ID, typConnection, True).PreTripAnswerID)
        ' Read back in the diary's time zone.
        Dim typRead As cls_QA_Answer = clsQA_Answer.GetPreTripAnswers(New List(Of Long) From {typAnswer.ID}, typDiary.TimeZoneID, typConnection)(typAnswer.ID)
        Assert.Equal(#2026-03-02 06:00#, typRead.AnswerTime)
        Assert.Equal(3L, typRead.QuestionSetID)
        ' The answer lines are looked up by diary ID and converted with the diary's time zone.
        Dim dtvLines As DataView = clsQA_AnswerLine.GetPreTripAnswerLines(typDiary.ID, typDiary.TimeZoneID, typConnection)
        Assert.Equal(1, dtvLines.Count)
        Assert.Equal(7L, CLng(dtvLines(0)("QuestionID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub IntervalRecordKeepsEachLinesReadingsAndIsLogged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typTemperature As cls_QA_Question = SaveQuestion(typConnection, "TEMP")
        ' 16 intervals of 30 minutes from 06:00 span 480 minutes, so the record runs to 14:00.
        Dim typRecord As New cls_FML_QCIntervalRecord With {.WorkCentreID = 4, .ShiftID = 2, .BatchCardID = 9, .QuestionSetID = 3, .AnswerDate = #3/2/2027#,
                                                           .IntervalStartTime = #3/2/2027 6:00:00 AM#, .IntervalMinutes = 30, .NumberOfIntervals = 16}

        Assert.True(clsQCIntervalRecord.InsertFML_QCIntervalRecord(typRecord, typConnection))
        Dim typLine As New cls_FML_QCIntervalRecordLine With {.FML_QCIntervalRecordID = typRecord.ID, .QuestionID = typTemperature.ID, .QuestionSetLineNo = 1, .Question = typTemperature.Question}
        ' Every interval column gets a reading: column 0 gets "20", column 1 gets "21", and the
        ' rest get "", so empty columns are stored too.
        For iInterval As Integer = 0 To cls_FML_QCIntervalRecordLine.kiNumberIntervalColumns - 1
            typLine.atypInterval(iInterval) = New cls_FML_QCIntervalRecordLine.clsQCReading With {.Text = If(iInterval < 2, CStr(20 + iInterval), "")}
        Next
        ' The line is tied to the record through the ID set by InsertFML_QCIntervalRecord.
        Assert.True(clsQCIntervalRecordLine.InsertFML_QCIntervalRecordLine(typLine, typConnection))

        Assert.Equal(30, clsQCIntervalRecord.GetFML_QCIntervalRecord(typRecord.ID, typConnection).IntervalMinutes)
        Dim typRead As cls_FML_QCIntervalRecordLine = clsQCIntervalRecordLine.GetFML_QCIntervalRecordLine(typLine.ID, typConnection)
        ' The first two readings come back as they were written, and the third stays empty.
        Assert.Equal({"20", "21", ""}, {typRead.atypInterval(0).Text, typRead.atypInterval(1).Text, typRead.atypInterval(2).Text})
        ' The stored question text is "TEMP?", following SaveQuestion's "?" suffix.
        Assert.Equal("TEMP?", typRead.Question)
        ' Two log rows: one for the record and one for its line. The question's own insert adds
        ' none here.
        Assert.Equal(2L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [UserUpdateLog]").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
