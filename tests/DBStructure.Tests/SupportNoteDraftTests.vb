''' <summary>The support notes' drafts, each from its public call on the stand-in database.</summary>
Public Class SupportNoteDraftTests

    ''' <summary>The site's SUPPORT_TASK_LINKS rows name each tool by its key (the Code) and hold its address in TextField1.</summary>
    <Fact>
    Public Sub TheTaskDraftsGoToTheAddressesTheSiteKeysByTool()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('SUPPORT_TASK_LINKS', 'LIQPLN', 'Planner', 'planner@example.test'), ('SUPPORT_TASK_LINKS', 'TRELLO', 'Board', 'board@example.test')")
        Dim lNoteID As Long = OfficeProgramTests.AddNote(typConnection)
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [SupportLine] ([SupportNoteID], [LineType], [Hours]) VALUES (@p0, 0, 1)", lNoteID)

        Assert.StartsWith("To: planner@example.test" & vbCrLf, OfficeProgramTests.DraftOf(Sub() clsSupport_Notes.GenerateLiquidPlannerTask(lNoteID, typConnection)))
        Assert.StartsWith("To: board@example.test" & vbCrLf, OfficeProgramTests.DraftOf(Sub() clsSupport_Notes.GenerateTrelloTask(lNoteID, typConnection)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
