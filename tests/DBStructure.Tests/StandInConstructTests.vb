''' <summary>
''' More of the T-SQL that src/ sends and SQL Server runs, on a fresh stand-in database: each construct through
''' the call that sends it.
''' </summary>
Public Class StandInConstructTests

    Private Shared Function SeedProduct(ByVal typConnection As clsConnectionVars, ByVal sCode As String) As Long
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}}))
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub JobIsReadBackWithItsProcessesInTheirOrder()
        ' ... ORDER BY [SortingPosition]: the list's [MFG_JobProcess].[SortingPosition], though the joined BOM process has one too.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lStatusID As Long = TestDatabase.AddParam(typConnection, "MFG_JOB_STATUS", "SCHEDULED", ICS_Enums.MFG_JOB_STATUS.Scheduled)
        Dim lFrame As Long = SeedProduct(typConnection, "FRAME")
        Dim lTube As Long = SeedProduct(typConnection, "TUBE")
        Dim lBolt As Long = SeedProduct(typConnection, "BOLT")
        Dim typJob As New cls_MFG_Job With {.JobNumber = "JOB-1", .ProductID = lFrame, .Quantity = 10, .OriginalQuantity = 10, .OutstandingQuantity = 10, .StatusID = lStatusID,
                                            .WarehouseID = 3, .FGWarehouseID = 3, .JobDate = #3/1/2027#, .ScheduledStartDate = #3/2/2027#, .ScheduledFinishDate = #3/5/2027#, .DateRequired = #3/6/2027#}
        typJob.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .ProductID = lFrame, .Quantity = 1, .TopLevel = 1},
                            New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .ProductID = lTube, .Quantity = 4, .SortingPosition = 2},
                            New cls_MFG_BOMProcess With {.ID = 3, .ParentID = 1, .ProductID = lBolt, .Quantity = 8, .SortingPosition = 1}}
        typJob.OperationLines = {}
        Dim clsJob As New clsMFGJob(typConnection)
        Assert.True(clsJob.InsertMFG_Job(typJob, False, typConnection))

        Dim typRead As cls_MFG_Job = clsJob.GetMFG_Job(typJob.ID, False, False)

        Assert.Equal({lFrame, lBolt, lTube}, typRead.Processes.Select(Function(p) p.ProductID).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
