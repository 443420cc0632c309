Imports DBConnector

''' <summary>The shop floor's records: shift notes, batch plan headers and the touch screen's batch log, on the stand-in database.</summary>
Public Class ShopFloorTests

    <Fact>
    Public Sub ShiftNoteIsFoundByItsDayWorkCentreAndShift()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typNote As New cls_FML_Notes With {.ShiftStartDate = #3/2/2027 6:00:00 AM#, .WorkCentreID = 4, .ShiftID = 2, .ProductID = 7, .Notes = "Short one operator", .NoteType = eNoteType.ShiftNotes}

        Assert.True(clsNotes.InsertFML_Notes(typNote, typConnection))
        Dim lNoteID As Long = typConnection.dbcConnector.Identity

        Assert.Equal("Short one operator", clsNotes.GetFML_Notes(lNoteID, typConnection).Notes)
        Assert.True(clsNotes.IsExist(#3/2/2027#, 4, 2, typConnection))
        Assert.True(clsNotes.IsExist(#3/2/2027#, 4, 2, 7, typConnection))
        Assert.False(clsNotes.IsExist(#3/3/2027#, 4, 2, typConnection))
        Assert.False(clsNotes.IsExist(#3/2/2027#, 4, 2, 8, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchPlanHeaderIsFoundForItsMasterBatchAndCard()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typHeader As New cls_FML_BatchPlanHeader With {.TopMostMasterBatchID = 3, .MasterBatchID = 4, .BatchCardID = 5, .UsingStartDate = #3/1/2027#, .UsingStartASAP = 1, .DateScheduleRun = #2/27/2027#}
        Assert.False(clsBatchPlanHeader.ExistFML_BatchPlanHeader(typHeader, typConnection))

        Assert.True(clsBatchPlanHeader.InsertFML_BatchPlanHeader(typHeader, typConnection))
        Dim lFoundID As Long
        Assert.True(clsBatchPlanHeader.ExistFML_BatchPlanHeader(typHeader, typConnection, lFoundID))
        typHeader.ID = lFoundID
        typHeader.UsingDueDate = #3/9/2027#
        Assert.True(clsBatchPlanHeader.UpdateFML_BatchPlanHeader(typHeader, typConnection))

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

        Assert.True(clsTSBatchLog.InsertFML_TSBatchLog(typLog, typConnection))
        Dim lLogID As Long = typConnection.dbcConnector.Identity

        Dim typRead As cls_FML_TSBatchLog = clsTSBatchLog.GetFML_TSBatchLog(lLogID, typConnection)
        Assert.Equal(9L, typRead.BatchCardID)
        Assert.Equal(#3/2/2027 9:30:00 AM#, typRead.EndDateTime)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
