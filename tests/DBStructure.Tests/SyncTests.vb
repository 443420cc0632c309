' Sync tests that drive clsSyncConfig and clsSync the way a sync run does. Exec and LoadSyncConfig
' put SyncConfig, Param and process rows in place. clsSyncConfig turns a SyncConfig row into a
' cls_SyncConfig whose table, columns and lookups come from the synced class's attributes.
' clsSync.GetDataToSync reads rows on one connection and adds a GUID column for each looked-up ID,
' and SyncUpdate writes such rows on a second connection, turning those GUIDs back into that
' side's IDs. The Param and SyncConfig rows have to exist before reading or writing, because the
' lookups resolve through them. Each test ends by requiring an empty handler message history, so a
' logged error fails the test even when every returned flag is true.
Imports CentralHandlerLibrary

''' <summary>
''' The sync jobs on the attributes of cls_SyncConfigProcess: clsSyncConfig reads which members sync
''' and how their IDs are looked up; clsSync reads rows with each looked-up ID's GUID and writes them
''' at another site, turning each GUID back into that site's ID.
''' </summary>
Public Class SyncTests

    Private Shared Sub Exec(typConnection As clsConnectionVars, sSQL As String, ParamArray values As Object())
        Dim hshParameters As New Hashtable
        ' With no values the loop never runs and an empty hashtable is passed.
        For i As Integer = 0 To values.Length - 1
            hshParameters.Add("@p" & i, values(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, hshParameters), sSQL)
    End Sub

    ''' <summary>Adds a SyncConfig row for the class and reads it as clsSyncConfig's callers do.</summary>
    Private Shared Function LoadSyncConfig(typConnection As clsConnectionVars, sClassName As String) As cls_SyncConfig
        ' A fresh GUID is the key the row is read back by, so the read does not depend on the
        ' identity the insert produced.
        Dim gConfig As Guid = Guid.NewGuid
        Exec(typConnection, "INSERT INTO [SyncConfig] ([ClassName], [GUID], [SyncInterval], [ChunkSizeGET]) VALUES (@p0, @p1, 5, 10)", sClassName, gConfig.ToString)
        ' GetSQL_SyncConfigExtra selects the config by the GUID string, and the single inserted
        ' row is Rows(0).
        Dim dtConfig As DataTable = typConnection.dbcConnector.GetDataTable(clsSyncConfig.GetSQL_SyncConfigExtra(typConnection, gConfig.ToString))
        ' GetSyncConfigSingle builds the cls_SyncConfig that the other tests pass to GetDataToSync
        ' and SyncUpdate.
        Return clsSyncConfig.GetSyncConfigSingle(typConnection, dtConfig.Rows(0))
    End Function

    <Fact>
    Public Sub ASyncConfigIsFoundByItsClassAndReadBackWithItsLastGet()
        Dim typConnection = TestDatabase.Connect()
        ' The ID is not set here; InsertSyncConfig has to fill it in, because the exclusion check
        ' and the WHERE clause below both use typConfig.ID.
        Dim typConfig As New cls_SyncConfig With {.FullClassName = "DBStructure.cls_SyncConfigProcess", .GUID = Guid.NewGuid, .Active = True, .ChunkSizeGET = 10}
        Assert.True(clsSyncConfig.InsertSyncConfig(typConfig, typConnection))
        ' A sync run records the last batch it got.
        typConfig.LastGetSyncGUID = Guid.NewGuid
        ' Stores the new LastGetSyncGUID on the saved row, and the re-read below must return it.
        Call New clsSync().UpdateLastGetSyncGUID(typConnection, typConfig)

        Assert.True(clsSyncConfig.IsExist_SyncConfig("DBStructure.cls_SyncConfigProcess", typConnection))
        ' Passing the config's own ID leaves that row out, so with only this config for the class
        ' the check finds nothing.
        Assert.False(clsSyncConfig.IsExist_SyncConfig("DBStructure.cls_SyncConfigProcess", typConnection, typConfig.ID))
        ' GetSQL_SyncConfig appends the given WHERE text as it stands, with the ID concatenated as
        ' a number.
        Dim typRead As cls_SyncConfig = clsSyncConfig.Populate_SyncConfig(typConnection.dbcConnector.GetDataSet(clsSyncConfig.GetSQL_SyncConfig(typConnection, " WHERE [ID] = " & typConfig.ID)), typConnection)
        Assert.Equal(typConfig.LastGetSyncGUID, typRead.LastGetSyncGUID)
        Assert.Equal(10, typRead.ChunkSizeGET)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheAttributesDecideWhichColumnsSync()
        Dim typConnection = TestDatabase.Connect()
        ' The row names only the class, and the table name, synced columns and field attributes
        ' checked below all come from that class.
        Dim typConfig = LoadSyncConfig(typConnection, "DBStructure.cls_SyncConfigProcess")

        ' The expected table name is the class name without its cls_ prefix.
        Assert.Equal("SyncConfigProcess", typConfig.TableName)
        ' Sync:=False members (ID, the display values) stay out; FullMethodName goes under its column
        ' name; GUID comes from cls_Sync itself.
        Assert.Equal({"GUID", "HostId", "LastUpdated", "MethodName", "RunModeId", "SequenceNo", "SyncConfigId"},
                     typConfig.SyncColumns.OrderBy(Function(s) s, StringComparer.Ordinal).ToArray)
        ' HostId is marked as a GUID lookup into PARAM for the SYNCCONFIG_PROCESS_HOST group,
        ' which is why the next test finds a HostIdGUID column in the sent data.
        Dim typHost = typConfig.SyncConfigClassFields.Single(Function(f) f.Name = "HostId")
        Assert.True(typHost.FieldAttributes.GUIDLookup)
        Assert.Equal("PARAM", typHost.FieldAttributes.GUIDLookupTable)
        Assert.Equal("Param.SYNCCONFIG_PROCESS_HOST", typHost.FieldAttributes.DependantClass)
        ' GUID is the sync key, the column a row is matched by on both sides.
        Assert.True(typConfig.SyncConfigClassFields.Single(Function(f) f.Name = "GUID").FieldAttributes.SyncKey)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory)
    End Sub

    <Fact>
    Public Sub AGuidLookupSendsTheLookedUpRowsGuid()
        ' The server: a host Param row and a config that the process row points at.
        Dim typServer = TestDatabase.Connect()
        Dim gHost As Guid = Guid.NewGuid
        ' The host parameter gets a known GUID so the sent HostIdGUID can be compared against it.
        Exec(typServer, "INSERT INTO [Param] ([Param], [Code], [NumField1], [GUID]) VALUES ('SYNCCONFIG_PROCESS_HOST', 'SERVER', 2, @p0)", gHost.ToString)
        ' Identity is read straight after the Param insert, before LoadSyncConfig adds another
        ' row.
        Dim lServerHostID As Long = typServer.dbcConnector.Identity
        Dim typServerConfig = LoadSyncConfig(typServer, "DBStructure.cls_SyncConfigProcess")
        Dim gProcess As Guid = Guid.NewGuid
        ' The values go to @p0 (the process GUID), @p1 (the host ID) and @p2 (the config ID), in
        ' the order they are passed.
        Exec(typServer, "INSERT INTO [SyncConfigProcess] ([SyncConfigId], [HostId], [RunModeId], [SequenceNo], [MethodName], [GUID], [UpdateDateTimeOffset]) VALUES (@p2, @p1, 0, 3, 'DBStructure.clsSyncConfig.PostProcessSyncFixScripts', @p0, '2024-05-01 10:00:00 +10:00')", gProcess.ToString, lServerHostID, typServerConfig.ID)

        Dim typSync As New clsSync
        ' Reads with a chunk size of 10, Guid.Empty in the GUID argument, no filters and Nothing
        ' as the last argument; the result holds the rows in Data and the sent rows' GUIDs in
        ' SyncResultGUIDs.
        Dim typRead As icsSync.cls_Sync.SyncResult = typSync.GetDataToSync(typServer, typServerConfig, 10, Guid.Empty, New List(Of icsSync.cls_Sync.SyncFilter), Nothing)
        Assert.True(typRead.IsSuccessful, typRead.Message)
        Dim drwSent As DataRow = typRead.Data.Tables(0).Rows(0)
        ' Case is ignored because the two sides may write the same GUID in different letter case.
        Assert.Equal(gHost.ToString, drwSent("HostIdGUID").ToString, ignoreCase:=True)
        ' SyncConfigId is looked up as well, as the config's GUID, so the receiving side can find
        ' its own copy of the config.
        Assert.Equal(typServerConfig.GUID.ToString, drwSent("SyncConfigIdGUID").ToString, ignoreCase:=True)
        ' Exactly one GUID is expected, the process row's own.
        Assert.Equal({gProcess}, typRead.SyncResultGUIDs.ToArray)

        Assert.Equal("", typServer.chlHandler.GetMessageHistory)
    End Sub

    <Fact>
    Public Sub RowsWithTypedGuidsAreWrittenAtTheSiteOnceEach()
        Dim typServer = TestDatabase.Connect()
        Dim gHost As Guid = Guid.NewGuid
        Exec(typServer, "INSERT INTO [Param] ([Param], [Code], [NumField1], [GUID]) VALUES ('SYNCCONFIG_PROCESS_HOST', 'SERVER', 2, @p0)", gHost.ToString)
        Dim typServerConfig = LoadSyncConfig(typServer, "DBStructure.cls_SyncConfigProcess")
        Exec(typServer, "INSERT INTO [SyncConfigProcess] ([SyncConfigId], [HostId], [RunModeId], [SequenceNo], [MethodName], [GUID], [UpdateDateTimeOffset]) VALUES (@p2, @p1, 0, 3, 'DBStructure.clsSyncConfig.PostProcessSyncFixScripts', @p0, '2024-05-01 10:00:00 +10:00')", Guid.NewGuid.ToString, typServer.dbcConnector.Identity, typServerConfig.ID)
        Dim dsSent As DataSet = New clsSync().GetDataToSync(typServer, typServerConfig, 10, Guid.Empty, New List(Of icsSync.cls_Sync.SyncFilter), Nothing).Data
        ' The rows arrive with their GUID typed as SQL Server's uniqueidentifier.
        Dim dsArrived As DataSet = dsSent.Clone()
        ' Clone copies the columns without any rows, and a DataColumn's type can only change while
        ' its table holds no data, so the GUID column is retyped before rows are added.
        dsArrived.Tables(0).Columns("GUID").DataType = GetType(Guid)
        For Each drwSent As DataRow In dsSent.Tables(0).Rows
            ' Each value is copied by position, and only the GUID column's string is parsed into a
            ' Guid.
            dsArrived.Tables(0).Rows.Add(drwSent.ItemArray.Select(Function(v, i) If(dsSent.Tables(0).Columns(i).ColumnName = "GUID", CObj(New Guid(v.ToString)), v)).ToArray)
        Next
        ' The site knows the host parameter and the config by their GUIDs.
        Dim typSite = TestDatabase.Connect()
        ' The site holds the same host GUID under its own Param ID, so SyncUpdate has to turn
        ' HostIdGUID into the site's ID.
        Exec(typSite, "INSERT INTO [Param] ([Param], [Code], [NumField1], [GUID]) VALUES ('SYNCCONFIG_PROCESS_HOST', 'SERVER', 2, @p0)", gHost.ToString)
        ' The site config reuses the server config's GUID, so SyncConfigIdGUID resolves to it.
        Exec(typSite, "INSERT INTO [SyncConfig] ([ClassName], [GUID], [SyncInterval], [ChunkSizeGET]) VALUES ('DBStructure.cls_SyncConfigProcess', @p0, 5, 10)", typServerConfig.GUID.ToString)
        Dim dtConfig As DataTable = typSite.dbcConnector.GetDataTable(clsSyncConfig.GetSQL_SyncConfigExtra(typSite, typServerConfig.GUID.ToString))
        Dim typSiteConfig = clsSyncConfig.GetSyncConfigSingle(typSite, dtConfig.Rows(0))

        ' One result is expected for the one row sent, and it must be successful.
        Dim lstResults As List(Of icsSync.cls_Sync.SyncResult) = New clsSync().SyncUpdate(typSite, dsArrived, typSiteConfig)

        Assert.Equal(1, lstResults.Count)
        Assert.True(lstResults(0).IsSuccessful, lstResults(0).Message)
        Assert.Equal("DBStructure.clsSyncConfig.PostProcessSyncFixScripts", typSite.dbcConnector.GetDataTable("SELECT [MethodName] FROM [SyncConfigProcess]").Rows(0)(0).ToString)
        Assert.Equal("", typSite.chlHandler.GetMessageHistory)
    End Sub

    <Fact>
    Public Sub AProcessStepSavedByItsOwnInsertSyncsUnderTheGuidTheDatabaseGaveIt()
        Dim typServer = TestDatabase.Connect()
        ' The host and run mode parameters, added without GUIDs as the parameter screens add them.
        Exec(typServer, "INSERT INTO [Param] ([Param], [Code], [NumField1]) VALUES ('SYNCCONFIG_PROCESS_HOST', 'SERVER', 2)")
        ' Each Identity is read right after its own insert; neither Param row is given a GUID by
        ' the test.
        Dim lHostID As Long = typServer.dbcConnector.Identity
        Exec(typServer, "INSERT INTO [Param] ([Param], [Code], [NumField1]) VALUES ('SYNCCONFIG_RUN_MODES', 'POST', 2)")
        Dim lRunModeID As Long = typServer.dbcConnector.Identity
        Dim typConfig = LoadSyncConfig(typServer, "DBStructure.cls_SyncConfigProcess")
        ' The object carries no GUID, so the GUID checked below is whatever the saved row holds.
        Assert.True(clsSyncConfigProcess.InsertSyncConfigProcess(New cls_SyncConfigProcess With {.SyncConfigId = typConfig.ID, .HostId = lHostID, .RunModeId = lRunModeID, .SequenceNo = 1,
                                                                                                 .FullMethodName = "DBStructure.clsSyncConfig.PostProcessSyncFixScripts"}, typServer))
        ' Reading the saved row back is the only way the test learns that GUID.
        Dim typSaved As cls_SyncConfigProcess = clsSyncConfigProcess.GetSyncConfigProcessList("WHERE SyncConfigId = " & typConfig.ID, typServer).Single

        Dim typRead As icsSync.cls_Sync.SyncResult = New clsSync().GetDataToSync(typServer, typConfig, 10, Guid.Empty, New List(Of icsSync.cls_Sync.SyncFilter), Nothing)

        Assert.True(typRead.IsSuccessful, typRead.Message)
        Assert.NotEqual(Guid.Empty, typSaved.GUID)
        Assert.Equal({typSaved.GUID}, typRead.SyncResultGUIDs.ToArray)
        Dim drwSent As DataRow = typRead.Data.Tables(0).Rows(0)
        ' The host was inserted first, so ORDER BY [ID] puts its GUID first, matching the order of
        ' the pair compared next.
        Dim dtParams As DataTable = typServer.dbcConnector.GetDataTable("SELECT [GUID] FROM [Param] WHERE [ID] IN (@Host, @RunMode) ORDER BY [ID]", New Hashtable From {{"@Host", lHostID}, {"@RunMode", lRunModeID}})
        Assert.Equal({New Guid(dtParams.Rows(0)(0).ToString), New Guid(dtParams.Rows(1)(0).ToString)}, {New Guid(drwSent("HostIdGUID").ToString), New Guid(drwSent("RunModeIdGUID").ToString)})
        Assert.Equal("", typServer.chlHandler.GetMessageHistory)
    End Sub

End Class
