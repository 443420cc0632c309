''' <summary>
''' The shared classes: the production calendar's quantity cleared for the unavailable day alone.
''' </summary>
Public Class SharedClassProductionCalendarTests

    <Fact>
    Public Sub AnUnavailableDayClearsThatDaysQuantityOnTheProductionCalendarOnly()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = ProductionLineTests.SeedProductionLine(typConnection, "LINE1")
        ProductionLineTests.SaveWeekCalendar(typConnection, lLineID)
        ' Manufacturing installed, read in as the calling program does when it starts; the process-wide list is cleared after.
        CodeListsFinanceOrdersServicesTests.InstallModule(typConnection, ICS_Enums.enumICSModules.ICSMFG)
        Try
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.ICSMFG, typConnection, True))

            Assert.True(clsUnavailableDates.Insert_UnavailableDates(New cls_UnavailableDates With {.DateDayUnavail = #1/6/2027#, .Active = 1, .TypeID = e_UnavailableDateType.FML}, typConnection))

            ' Monday to Friday, two units a day: Wednesday the 6th alone is cleared.
            Dim tblDays As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DefaultDailyQty] FROM [MFG_ProductionLineDay] ORDER BY [DayDate]")
            Assert.Equal({2, 2, 0, 2, 2}, tblDays.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            GetType(clsModulesInstalled).GetField("_hstModulesInstalled", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        End Try
    End Sub

End Class
