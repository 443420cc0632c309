''' <summary>
''' The services jobs beside the e-mail queue: sync configs, support notes and their histories, CRM
''' and task schedules.
''' </summary>
Public Class SupportJobsTests

    <Fact>
    Public Sub ASyncConfigIsReadByItsIDWithItsClassMembers()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typConfig As New cls_SyncConfig With {.FullClassName = "DBStructure.cls_SyncConfigProcess", .GUID = Guid.NewGuid, .Active = True, .ChunkSizeGET = 10}
        Assert.True(clsSyncConfig.InsertSyncConfig(typConfig, typConnection))
        Assert.True(clsSyncConfig.InsertSyncConfig(New cls_SyncConfig With {.FullClassName = "DBStructure.cls_SyncConfigProcess", .GUID = Guid.NewGuid, .Active = True, .ChunkSizeGET = 20}, typConnection))

        Dim typRead As cls_SyncConfig = clsSyncConfig.GetSyncConfig(typConfig.ID, typConnection)

        Assert.Equal(typConfig.GUID, typRead.GUID)
        Assert.Equal(10, typRead.ChunkSizeGET)
        Assert.Equal("SyncConfigProcess", typRead.TableName)
        Assert.Equal(0L, clsSyncConfig.GetSyncConfig(typConfig.ID + 100, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
