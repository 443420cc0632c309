' Exercises the shop-floor record classes against a database opened per test by
' TestDatabase.Connect, seeding rows through the classes' insert calls or raw SQL and reading them
' back through their getters. Where a new key is needed, the connector's Identity is read straight
' after the insert that made it. StaffGrid builds the table shape that both staff save calls read,
' and the staff tests feed it rows positionally in its column order. Every test ends by asserting
' the connection handler's message history is empty, so any error the calls logged fails the test
' even when their return values look right.
Imports DBConnector

''' <summary>The shop floor's records: shift notes, batch plan headers and the touch screen's batch log, on the stand-in database.</summary>
Public Class ShopFloorTests

    <Fact>
    Public Sub ShiftNoteIsFoundByItsDayWorkCentreAndShift()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typNote As New cls_FML_Notes With {.ShiftStartDate = #3/2/2027 6:00:00 AM#, .WorkCentreID = 4, .ShiftID = 2, .ProductID = 7, .Notes = "Short one operator", .NoteType = eNoteType.ShiftNotes}

        ' InsertFML_Notes reports success as a Boolean and leaves the new key to be read from the
        ' connector, which is why Identity is taken immediately afterwards, before any other
        ' statement runs.
        Assert.True(clsNotes.InsertFML_Notes(typNote, typConnection))
        Dim lNoteID As Long = typConnection.dbcConnector.Identity

        Assert.Equal("Short one operator", clsNotes.GetFML_Notes(lNoteID, typConnection).Notes)
        ' The note was saved with a 06:00 shift start, but these lookups pass only the day and
        ' still expect a match, so IsExist is relied on to compare the day rather than the exact
        ' time.
        Assert.True(clsNotes.IsExist(#3/2/2027#, 4, 2, typConnection))
        Assert.True(clsNotes.IsExist(#3/2/2027#, 4, 2, 7, typConnection))
        ' The following day finds nothing, and the product overload misses with product 8 because
        ' the note carries product 7.
        Assert.False(clsNotes.IsExist(#3/3/2027#, 4, 2, typConnection))
        Assert.False(clsNotes.IsExist(#3/2/2027#, 4, 2, 8, typConnection))
        ' An empty history means none of the calls above wrote an error through the handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchPlanHeaderIsFoundForItsMasterBatchAndCard()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typHeader As New cls_FML_BatchPlanHeader With {.TopMostMasterBatchID = 3, .MasterBatchID = 4, .BatchCardID = 5, .UsingStartDate = #3/1/2027#, .UsingStartASAP = 1, .DateScheduleRun = #2/27/2027#}
        ' Before the insert the header is absent, so a miss must come back as False rather than as
        ' a failure.
        Assert.False(clsBatchPlanHeader.ExistFML_BatchPlanHeader(typHeader, typConnection))

        Assert.True(clsBatchPlanHeader.InsertFML_BatchPlanHeader(typHeader, typConnection))
        Dim lFoundID As Long
        ' This overload hands back the matching row's ID through its third argument; it is copied
        ' onto the header so that the update below targets that row.
        Assert.True(clsBatchPlanHeader.ExistFML_BatchPlanHeader(typHeader, typConnection, lFoundID))
        typHeader.ID = lFoundID
        typHeader.UsingDueDate = #3/9/2027#
        Assert.True(clsBatchPlanHeader.UpdateFML_BatchPlanHeader(typHeader, typConnection))

        ' The read-back is keyed by the same top-most master batch, master batch and batch card
        ' triple (3, 4, 5) the header was saved with, and it must return the updated due date and
        ' the unchanged ASAP flag.
        Dim typRead As cls_FML_BatchPlanHeader = clsBatchPlanHeader.GetFML_BatchPlanHeader(3, 4, 5, typConnection)
        Assert.Equal(lFoundID, typRead.ID)
        Assert.Equal(#3/9/2027#, typRead.UsingDueDate)
        Assert.Equal(1, typRead.UsingStartASAP)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TouchScreenBatchLogRecordsWhenACardWasWorked()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLog As New cls_FML_TSBatchLog With {.WorkCentreID = 4, .ShiftID = 2, .ShiftStartDate = #3/2/2027 6:00:00 AM#, .BatchCardID = 9,
                                                  .StartDateTime = #3/2/2027 7:00:00 AM#, .EndDateTime = #3/2/2027 9:30:00 AM#}

        ' As with the notes, the insert returns a Boolean and the log's key comes from Identity on
        ' the next line.
        Assert.True(clsTSBatchLog.InsertFML_TSBatchLog(typLog, typConnection))
        Dim lLogID As Long = typConnection.dbcConnector.Identity

        Dim typRead As cls_FML_TSBatchLog = clsTSBatchLog.GetFML_TSBatchLog(lLogID, typConnection)
        ' The Long literal matches the Long type of BatchCardID.
        Assert.Equal(9L, typRead.BatchCardID)
        ' The end time must come back with its minutes intact (09:30), not rounded to the hour.
        Assert.Equal(#3/2/2027 9:30:00 AM#, typRead.EndDateTime)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The staff grid's rows as the touch screen holds them: the staff header's and the employee's columns side by side.</summary>
    Friend Shared Function StaffGrid() As DataView
        ' Column order matters: the staff tests call Rows.Add positionally with ten Long values
        ' (ID through Last_WorkCentreID), then five dates (ShiftStartDate through DateUpdated),
        ' then EmployeeName and EmployeeNo, so moving a column here misaligns every row they add.
        Dim dtStaff As New DataTable
        For Each sColumn As String In {"ID", "BatchCardStaffID", "WarehouseID", "WorkCentreID", "ShiftID", "BatchCardID", "EmployeeID", "CreatedByID", "UpdatedByID", "Last_WorkCentreID"}
            dtStaff.Columns.Add(sColumn, GetType(Long))
        Next
        For Each sColumn As String In {"ShiftStartDate", "StartDateTime", "EndDateTime", "DateCreated", "DateUpdated"}
            dtStaff.Columns.Add(sColumn, GetType(Date))
        Next
        dtStaff.Columns.Add("EmployeeName", GetType(String))
        dtStaff.Columns.Add("EmployeeNo", GetType(String))
        ' The table is given a parent DataSet before its default view is handed out.
        Dim dtsGrid As New DataSet
        dtsGrid.Tables.Add(dtStaff)
        ' Callers add rows through the returned view's Table, and the save calls receive the view
        ' itself.
        Return dtStaff.DefaultView
    End Function

    <Fact>
    Public Sub StaffOfAWorkCentreShiftAreSavedAndTheirHoursGoOnTheShiftsBatchCard()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The shift runs from 06:00 to 14:00 on the 1900 base date, which is eight hours, and is
        ' flagged for Monday to Friday.
        Dim typDay As New cls_Shift With {.Code = "DAY", .Name = "DAY", .StartTime = #1/1/1900 6:00:00 AM#, .EndTime = #1/1/1900 2:00:00 PM#,
                                          .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes, .FridayFlag = YesNoType.Yes}
        Assert.True(clsShift.InsertShift(typDay, typConnection))
        ' The shift's key is copied from Identity by hand, while the work centre's ID is read
        ' straight from typCentre after its insert.
        typDay.ID = typConnection.dbcConnector.Identity
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Employee] ([EmployeeNo], [Name], [Active]) VALUES ('E07', 'Kim Lee', 1)"))
        Dim lEmployeeID As Long = typConnection.dbcConnector.Identity
        ' Batch card 8 completed 50 on the centre during Tuesday's day shift.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ProductID], [WorkCentreID], [ShiftID], [CompletionDate], [ActualQty], [UOMID], [IsReversed], [ReverseCompletionID]) VALUES (8, 3, @CentreID, @ShiftID, '2027-01-05T11:00:00', 50, 0, 0, 0)",
                                                       New Hashtable From {{"@CentreID", typCentre.ID}, {"@ShiftID", typDay.ID}}))
        Dim dtvStaff As DataView = StaffGrid()
        ' ID and BatchCardStaffID are 0 and ShiftStartDate is null for a row not yet saved; the
        ' lookups below then find the staff at the day plus the shift's 06:00 start, so the save
        ' places the row in the shift from the day and shift it is given.
        dtvStaff.Table.Rows.Add(0, 0, 3, typCentre.ID, typDay.ID, 0, lEmployeeID, 0, 0, 0, DBNull.Value, #1/5/2027 6:00:00 AM#, #1/5/2027 2:00:00 PM#, DBNull.Value, DBNull.Value, "Kim Lee", "E07")

        ' The save receives the whole shift object rather than its ID, together with the day and
        ' the centre.
        Assert.True(clsFML_BatchCardStaff.SaveWorkCentreStaffDataView(dtvStaff, #1/5/2027#, typCentre.ID, typDay, typConnection))

        ' Staff rows are looked up by the shift's start timestamp, its centre and its shift.
        Dim lstStaff As List(Of cls_FML_BatchCardStaffEmployee) = clsFML_BatchCardStaffEmployee.GetFML_BatchCardStaffEmployees(#1/5/2027 6:00:00 AM#, typCentre.ID, typDay.ID, typConnection)
        Assert.Equal(1, lstStaff.Count)
        Assert.Equal(lEmployeeID, lstStaff(0).EmployeeID)
        ' The employee's eight hours go onto a time card of the one batch card completed in the shift.
        Dim lstCards As List(Of cls_MFG_TimeCard) = clsTimeCard.GetMFG_TimeCards(" WHERE [EmployeeID] = " & lEmployeeID, typConnection)
        Assert.Equal(1, lstCards.Count)
        Assert.Equal(8L, lstCards(0).BatchCardID)
        ' Eight hours is 14:00 minus 06:00, the row's start and end, and all of it goes to card 8,
        ' the only card completed on this centre in the shift (at 11:00).
        Assert.Equal(8.0, CDbl(lstCards(0).NormalHours))
        ' The time card's date is the day alone, without the shift's 06:00 start time.
        Assert.Equal(#1/5/2027#, lstCards(0).TimeCardDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NewStaffOfAWorkCentreShiftShareOneHeader()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typDay As New cls_Shift With {.Code = "DAY", .Name = "DAY", .StartTime = #1/1/1900 6:00:00 AM#, .EndTime = #1/1/1900 2:00:00 PM#,
                                          .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes, .FridayFlag = YesNoType.Yes}
        Assert.True(clsShift.InsertShift(typDay, typConnection))
        typDay.ID = typConnection.dbcConnector.Identity
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        Dim dtvStaff As DataView = StaffGrid()
        For Each sEmployee As String In {"E07", "E08"}
            ' The number is used for both EmployeeNo and Name, and Identity is read on the next
            ' line, before the loop's next insert replaces it.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Employee] ([EmployeeNo], [Name], [Active]) VALUES (@No, @No, 1)", New Hashtable From {{"@No", sEmployee}}))
            dtvStaff.Table.Rows.Add(0, 0, 3, typCentre.ID, typDay.ID, 0, typConnection.dbcConnector.Identity, 0, 0, 0, DBNull.Value, #1/5/2027 6:00:00 AM#, #1/5/2027 2:00:00 PM#, DBNull.Value, DBNull.Value, sEmployee, sEmployee)
        Next

        Assert.True(clsFML_BatchCardStaff.SaveWorkCentreStaffDataView(dtvStaff, #1/5/2027#, typCentre.ID, typDay, typConnection))

        Dim lstStaff As List(Of cls_FML_BatchCardStaffEmployee) = clsFML_BatchCardStaffEmployee.GetFML_BatchCardStaffEmployees(#1/5/2027 6:00:00 AM#, typCentre.ID, typDay.ID, typConnection)
        Assert.Equal(2, lstStaff.Count)
        ' Both employees point at the same BatchCardStaffID, and the table count below confirms
        ' exactly one header, so the save creates a single header per centre, shift and day rather
        ' than one per employee.
        Assert.Equal(lstStaff(0).BatchCardStaffID, lstStaff(1).BatchCardStaffID)
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [FML_BatchCardStaff]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub EmployeeMovedToAnotherWorkCentreTakesTheShiftsHoursWithThem()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typDay As New cls_Shift With {.Code = "DAY", .Name = "DAY", .StartTime = #1/1/1900 6:00:00 AM#, .EndTime = #1/1/1900 2:00:00 PM#,
                                          .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes, .FridayFlag = YesNoType.Yes}
        Assert.True(clsShift.InsertShift(typDay, typConnection))
        typDay.ID = typConnection.dbcConnector.Identity
        Dim typMixing As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
        Dim typFilling As New cls_MFG_WorkCentre With {.Code = "FIL1", .Description = "Filling", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typMixing, typConnection))
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typFilling, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Employee] ([EmployeeNo], [Name], [Active]) VALUES ('E07', 'Kim Lee', 1)"))
        Dim lEmployeeID As Long = typConnection.dbcConnector.Identity
        ' Batch card 8 was completed on the mixer and batch card 9 on the filler in Tuesday's day shift.
        For Each oCompletion In {New With {.CardID = 8, .CentreID = typMixing.ID}, New With {.CardID = 9, .CentreID = typFilling.ID}}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ProductID], [WorkCentreID], [ShiftID], [CompletionDate], [ActualQty], [UOMID], [IsReversed], [ReverseCompletionID]) VALUES (@CardID, 3, @CentreID, @ShiftID, '2027-01-05T11:00:00', 50, 0, 0, 0)",
                                                           New Hashtable From {{"@CardID", oCompletion.CardID}, {"@CentreID", oCompletion.CentreID}, {"@ShiftID", typDay.ID}}))
        Next
        Dim dtvStaff As DataView = StaffGrid()
        dtvStaff.Table.Rows.Add(0, 0, 3, typMixing.ID, typDay.ID, 0, lEmployeeID, 0, 0, 0, DBNull.Value, #1/5/2027 6:00:00 AM#, #1/5/2027 2:00:00 PM#, DBNull.Value, DBNull.Value, "Kim Lee", "E07")
        Assert.True(clsFML_BatchCardStaff.SaveWorkCentreStaffDataView(dtvStaff, #1/5/2027#, typMixing.ID, typDay, typConnection))
        ' The employee's row, read back, is moved from the mixer to the filler.
        Dim typSaved As cls_FML_BatchCardStaffEmployee = clsFML_BatchCardStaffEmployee.GetFML_BatchCardStaffEmployees(#1/5/2027 6:00:00 AM#, typMixing.ID, typDay.ID, typConnection)(0)
        dtvStaff.Table.Rows.Clear()
        ' The saved ID and BatchCardStaffID mark the row as existing, WorkCentreID now names the
        ' filler, and Last_WorkCentreID carries the mixer so the save can tell where the employee
        ' came from.
        dtvStaff.Table.Rows.Add(typSaved.ID, typSaved.BatchCardStaffID, 3, typFilling.ID, typDay.ID, 0, lEmployeeID, 0, 0, typMixing.ID, DBNull.Value, #1/5/2027 6:00:00 AM#, #1/5/2027 2:00:00 PM#, DBNull.Value, DBNull.Value, "Kim Lee", "E07")

        ' This save is keyed by the employee rather than by a work centre.
        Assert.True(clsFML_BatchCardStaff.SaveEmployeeStaffDataView(dtvStaff, #1/5/2027#, lEmployeeID, typDay, typConnection))

        ' The mixer's batch card loses the hours and the filler's gets them.
        Dim lstCards As List(Of cls_MFG_TimeCard) = clsTimeCard.GetMFG_TimeCards(" WHERE [EmployeeID] = " & lEmployeeID, typConnection)
        ' Only card 9 remains, so the mixer's time card for card 8 is removed rather than left at
        ' zero hours.
        Assert.Equal({9L}, lstCards.Select(Function(c) c.BatchCardID).ToArray)
        Assert.Equal(8.0, CDbl(lstCards(0).NormalHours))
        ' The mixer's shift is left with no staff row for the moved employee.
        Assert.Empty(clsFML_BatchCardStaffEmployee.GetFML_BatchCardStaffEmployees(#1/5/2027 6:00:00 AM#, typMixing.ID, typDay.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardKeepsTheOverCompletionsAllowedOnIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' A VB array bound of 1 gives two elements, one for the finished product and one for its
        ' ingredient.
        Dim lProducts(1) As Long
        For i As Integer = 0 To 1
            ' The inline array is indexed by i, so product 0 is PAINT and product 1 is RESIN.
            Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", {"PAINT", "RESIN"}(i)}}))
            lProducts(i) = dbc.Identity
        Next
        ' The status ID is looked up from the Entered batch card status rather than hard-coded.
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lProducts(0), .Quantity = 200, .StatusID = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)),
                                                   .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lProducts(1), .StdQuantity = 120, .MixName = "Mix", ._SOHConvQty = 1}}
        typCard.BatchProcLines = {}
        ' The supervisor let 230 be completed from lot R1 where 200 were required: 15% over.
        typCard.OverCompLogEntries.Add(New cls_FML_BatchCardOverCompLog With {.DateLogged = #1/6/2027 3:00:00 PM#, .UserID = 7, .ProductID = lProducts(1), .SerialBatch = "R1",
                                                                              .CompletionQty = 30, .TotalCompletionQty = 230, .RequiredQty = 200, .BatchOverCompPerc = 15, .OverallPercOver = 15})

        ' The insert sets typCard.ID, which the query below uses, and it writes the
        ' over-completion log entries together with the card.
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))

        ' GetFML_BatchCardOverCompLog takes a raw WHERE clause and returns a single record for the
        ' card.
        Dim typLog As cls_FML_BatchCardOverCompLog = clsBatchCardOverCompLog.GetFML_BatchCardOverCompLog(" WHERE [BatchCardID] = " & typCard.ID, typConnection)
        Assert.Equal("R1", typLog.SerialBatch)
        ' The quantities and percentages come back as doubles, so they are compared with 230.0 and
        ' 15.0.
        Assert.Equal(230.0, typLog.TotalCompletionQty)
        Assert.Equal(15.0, typLog.BatchOverCompPerc)
        Assert.Equal(7L, typLog.UserID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
