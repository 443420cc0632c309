''' <summary>Time sheets: the record of a shift's time cards brought up to date and the hours added to each card, on the stand-in database.</summary>
Public Class TimeSheetTests

    <Fact>
    Public Sub ShiftsTimeCardUpdateKeepsTheHoursAddedToEachCard()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        For Each dteStart As Date In {#3/2/2027 6:00:00 AM#, #3/3/2027 6:00:00 AM#}
            Assert.True(clsTSTimeCardUpdate.InsertFML_TSTimeCardUpdate(New cls_FML_TSTimeCardUpdate With {.WorkCentreID = 4, .ShiftID = 2, .ShiftStartDate = dteStart}, typConnection))
        Next
        ' The latest update of the work centre's shift, as the reconciliation looks it up.
        Dim typUpdate As cls_FML_TSTimeCardUpdate = clsTSTimeCardUpdate.GetFML_TSTimeCardUpdate(" WHERE WorkCentreID = 4 AND ShiftID = 2 ORDER BY ShiftStartDate DESC ", typConnection, 1)
        Assert.Equal(#3/3/2027 6:00:00 AM#, typUpdate.ShiftStartDate)
        typUpdate.TimeCardsUpdatedFlag = 1
        Assert.True(clsTSTimeCardUpdate.UpdateFML_TSTimeCardUpdate(typUpdate, typConnection))
        Assert.Equal(1, clsTSTimeCardUpdate.GetFML_TSTimeCardUpdate(typUpdate.ID, typConnection).TimeCardsUpdatedFlag)

        Dim typDetail As New cls_FML_TSTimeCardUpdateDetail With {.FML_TSTimeCardUpdateID = typUpdate.ID, .MFG_TimeCardID = 31, .HoursAdded = 2.5}
        Assert.True(clsTSTimeCardUpdateDetail.InsertFML_TSTimeCardUpdateDetail(typDetail, typConnection))
        Dim sCard As String = " WHERE MFG_TimeCardID = 31 AND FML_TSTimeCardUpdateID = " & typUpdate.ID
        typDetail = clsTSTimeCardUpdateDetail.GetFML_TSTimeCardUpdateDetail(sCard, typConnection)
        typDetail.HoursAdded = 3.25
        Assert.True(clsTSTimeCardUpdateDetail.UpdateFML_TSTimeCardUpdateDetail(typDetail, typConnection))
        Assert.Equal(3.25, clsTSTimeCardUpdateDetail.GetFML_TSTimeCardUpdateDetail(typDetail.ID, typConnection).HoursAdded)
        ' A card reversed out of the shift loses its detail.
        Assert.True(clsTSTimeCardUpdateDetail.DeleteFML_TSTimeCardUpdateDetail(typDetail, typConnection))
        Assert.Equal(0L, clsTSTimeCardUpdateDetail.GetFML_TSTimeCardUpdateDetail(sCard, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
