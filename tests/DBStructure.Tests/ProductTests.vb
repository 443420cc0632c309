Imports CentralHandlerLibrary

''' <summary>A route's lines read back through clsRouteLine into cls_RouteHeader and cls_RouteLines.</summary>
Public Class ProductTests

    Private Shared Function NewConnection() As clsConnectionVars
        Dim chlHandler As New Handler("DBStructure.Tests", True, 15000, False, "Log.dat", "1.0")
        Dim dbcConnector As New DBConnector.SQLServer
        Assert.True(dbcConnector.OpenConnection("localhost", "", TestDatabase.CreateDatabase(), "", ""))
        chlHandler.DatabaseObject = dbcConnector
        Dim typConnection As New clsConnectionVars
        typConnection.dbcConnector = dbcConnector
        typConnection.chlHandler = chlHandler
        typConnection.mlpProcessor = New Multilingual.Processor
        Return typConnection
    End Function

    <Fact>
    Public Sub PopulateAllRouteLinesKeysTheRoutesLinesBySequenceWithTheirStopNames()
        Dim typConnection = NewConnection()
        With typConnection.dbcConnector
            .ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney depot')")
            .ExecSQL("INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (7, 0, 3, 12.5, 2, 'Gate 4')")
            .ExecSQL("INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (7, 1, 1, 0, 1, NULL)")
            .ExecSQL("INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (8, 1, 1, 0, 1, NULL)")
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
