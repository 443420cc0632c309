''' <summary>A route's lines read back through clsRouteLine into cls_RouteHeader and cls_RouteLines.</summary>
Public Class ProductTests

    <Fact>
    Public Sub PopulateAllRouteLinesKeysTheRoutesLinesBySequenceWithTheirStopNames()
        Dim typConnection = TestDatabase.Connect()
        With typConnection.dbcConnector
            .ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney depot')")
            Dim lDepotID As Long = .Identity
            .ExecSQL("INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (7, 0, 3, 12.5, 2, 'Gate 4')")
            .ExecSQL("INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (7, " & lDepotID & ", 1, 0, 1, NULL)")
            .ExecSQL("INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (8, " & lDepotID & ", 1, 0, 1, NULL)")
        End With
        Dim typRoute As New cls_RouteHeader With {.ID = 7}

        clsRouteLine.PopulateAllRouteLines(typRoute, typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal({1, 2}, typRoute.RouteLines.Keys.OrderBy(Function(k) k).ToArray())
        Assert.Equal("Sydney depot", typRoute.RouteLines(1).Description)
        Assert.Equal("Gate 4", typRoute.RouteLines(2).Description)
        Assert.Equal(12.5D, typRoute.RouteLines(2).Distance)
    End Sub

    <Fact>
    Public Sub EncryptionRoundTripsAndTheDefaultPhraseReadsWhatTheNamedOneWrote()
        Dim sText As String = "s3cret"
        Dim encNamed As New CommonLibrary.Encryption("CommonLibrary.Encryption")
        encNamed.Encrypt(sText)
        Assert.NotEqual("s3cret", sText)
        Dim encDefault As New CommonLibrary.Encryption
        encDefault.Decrypt(sText)
        Assert.Equal("s3cret", sText)
    End Sub
End Class
