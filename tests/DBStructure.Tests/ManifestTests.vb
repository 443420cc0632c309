''' <summary>Transport manifests and delivery runs: runs found by postcode on their days of the delivery cycle, the database functions manifests read, on the stand-in database.</summary>
Public Class ManifestTests

    <Fact>
    Public Sub DeliveryRunIsFoundByPostcodeWithTheNextDayItGoes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A one-week delivery cycle from Monday 2 March 2026; the run goes on its days 2 and 4 (Wednesday and Friday).
        Assert.True(clsDelivCycleSetup.InsertTMS_DelivCycleSetup(New cls_TMS_DelivCycleSetup With {.StartDate = #3/2/2026#, .NumCycleWeeks = 1}, typConnection))
        Dim typRun As New cls_DeliveryRun With {.Code = "NTH", .Description = "North side"}
        typRun.DeliveryRunDays.Add(New cls_DeliveryRunDay With {.OffsetDays = 2})
        typRun.DeliveryRunDays.Add(New cls_DeliveryRunDay With {.OffsetDays = 4})
        typRun.DeliveryRunPostCodes.Add(New cls_DeliveryRunPostCode With {.PostCode = "4000", .Suburb = "BRISBANE"})
        Assert.True(clsDeliveryRun.InsertDeliveryRun(typRun, typConnection))

        Dim typFound As cls_DeliveryRun = clsDeliveryRun.GetDeliveryRunFromPostcode("4000", "BRISBANE", typConnection, #3/5/2026#)

        Assert.Equal(typRun.ID, typFound.ID)
        Assert.Equal("North side", typFound.Description)
        Assert.Equal(#3/6/2026#, typFound._NextAvailDate)
        ' From Saturday the next day it goes is Wednesday.
        Assert.Equal(#3/11/2026#, clsDeliveryRun.GetNextAvailScheduleDate(typRun.ID, #3/7/2026#, typConnection))
        ' A postcode it does not serve finds none.
        Assert.Equal(0L, clsDeliveryRun.GetDeliveryRunFromPostcode("4101", "", typConnection, #3/5/2026#).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
