''' <summary>
''' The types of the columns that the stand-in gives back where SQL Server types an expression (a function's
''' RETURNS type, ISNULL's first argument's), through the calls that read them.
''' </summary>
Public Class StandInResultTypeTests

    <Fact>
    Public Sub TripPlanLinesInTheDriversTimeAreDates()
        ' The grid statement reads dbo.ConvertFromUTCDate(...) (RETURNS DATETIME) and DATEADD of it: date columns, so the view filters by date.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TimeZone] ([Code], [Offset], [DSTUsedFlag]) VALUES ('QLD', 10, 0)"))
        Dim lTimeZoneID As Long = dbc.Identity
        Dim sLine As String = "INSERT INTO [TMS_TripPlanEstLine] ([TripPlanID], [LineTime], [Location], [BreakLength]) VALUES (4, @At, @Location, @Break)"
        Assert.True(dbc.ExecSQL(sLine, New Hashtable From {{"@At", #3/1/2026 8:00:00 PM#}, {"@Location", "Depot"}, {"@Break", 0}}))
        Assert.True(dbc.ExecSQL(sLine, New Hashtable From {{"@At", #3/2/2026 1:00:00 AM#}, {"@Location", "Gympie"}, {"@Break", 0.5}}))

        Dim dtvLines As DataView = clsTripPlanEstLine.GetTripPlanEstLines(4, lTimeZoneID, typConnection)
        dtvLines.RowFilter = "LineTime >= #3/2/2026 10:00#"

        Assert.Equal(1, dtvLines.Count)
        Assert.Equal("Gympie", dtvLines(0)("Location"))
        Assert.Equal(#3/2/2026 11:00:00 AM#, dtvLines(0)("LineTime"))
        Assert.Equal(#3/2/2026 11:30:00 AM#, dtvLines(0)("EndRestTime"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ClientPreferenceFieldWithNoSavedValueIsShown()
        ' ISNULL(CP.LastUpdated, '19000101') takes LastUpdated's type: a date, 1 January 1900 where no value is saved.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "DELIVERY", 0)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1], [Active], [LastUpdated]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'DEFAULT_STATE', 'Default state', @Group, 'STATE', 1, @Now)", New Hashtable From {{"@Group", lGroupID}, {"@Now", Now}}))

        Using frmPreferences As New frmClientPreferences(typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.FormMode_EDIT, .GroupNameID = lGroupID, .GroupName = "Delivery"}
            frmPreferences.Show()
            Assert.Single(frmPreferences.Controls.Find("txtDefault_DEFAULT_STATE", True))
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
