''' <summary>
''' The shared classes' calls, each run from the job it belongs to: a planned batch's move window, and a purchase request
''' line's required date.
''' </summary>
Public Class SharedClassBatchMoveAndDateFormatTests

    ''' <summary>
    ''' The planner selects the paint stage of a master batch: it may move from its predecessor's start up to the earliest
    ''' delivery date of the orders under its top master batch (clsBatchesToMove.AnalyseDependencies through LesserDate and GreaterDate).
    ''' </summary>
    <Fact>
    Public Sub ASelectedStageOfAMasterBatchMayMoveBetweenItsPredecessorAndTheDeliveryDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lShiftID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Shift] ([Code], [Name], [StartTime], [EndTime]) VALUES ('DAY', 'DAY', '1900-01-01T08:00:00', '1900-01-01T16:30:00')")
        ' The top master batch's paint (order due Friday) is planned on Tuesday; its sub batch's base (another order, due
        ' Thursday) is mixed on Monday.
        Dim lTopMasterID As Long
        For Each oStage In {New Object() {"Paint", #1/5/2027 8:00:00 AM#, 1, #1/8/2027#}, New Object() {"Base", #1/4/2027 8:00:00 AM#, 2, #1/7/2027#}}
            Dim lOrderID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [SalesOrder] ([OrderNo], [DeliveryDate]) VALUES (@p0, @p1)", oStage(0), oStage(3))
            Dim lMasterID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FML_MasterBatch] ([SalesOrderLineID]) VALUES (@p0)", TransportManifestJobsTests.Add(typConnection, "INSERT INTO [SalesOrderLine] ([SalesOrderID]) VALUES (@p0)", lOrderID))
            If lTopMasterID = 0 Then lTopMasterID = lMasterID
            Dim lFormulaID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FML_Formula] ([Code], [Description], [ProductID]) VALUES (@p0, @p0, 7)", oStage(0))
            Dim lCardID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FML_BatchCard] ([FormulaID], [ProductID], [MasterBatchID], [WarehouseID], [StatusID], [FMWorkCentreID], [QtyCompleted]) VALUES (@p0, 7, @p1, 3, 1, 0, 0)", lFormulaID, lMasterID)
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FML_BatchCardPlan] ([BatchPlanHeaderID], [DependencyDepth], [BatchCardID], [WarehouseID], [TopMostMasterBatchID], [WorkCentreID], [ShiftID], [BatchDateTime], [ShiftStartDate], [DurationHours], [Quantity], [UOMID]) VALUES (0, @p0, @p1, 3, @p2, 1, @p3, @p4, @p4, 4, 100, 0)",
                oStage(2), lCardID, lTopMasterID, lShiftID, oStage(1))
        Next
        Dim dtvPlans As DataView = typConnection.dbcConnector.GetDataView("SELECT P.[ID], P.[BatchCardID], P.[TopMostMasterBatchID], BC.[WarehouseID], BC.[FormulaID], BC.[ProductID], BC.[FMWorkCentreID], BC.[StatusID] FROM [FML_BatchCardPlan] AS P INNER JOIN [FML_BatchCard] AS BC ON BC.[ID] = P.[BatchCardID] ORDER BY P.[ID]")
        Using frmHost As New Windows.Forms.Form
            typConnection.chlHandler.ApplicationObject = frmHost
            Dim typMove As New clsPlanMoveScheduledItems.clsBatchesToMove(eBatchSchedulingContents.MoveExistingPlans, typConnection)
            Assert.True(typMove.AddRowToBatchDetails(dtvPlans(0), True, typConnection))

            Assert.Equal(New Date?(#1/4/2027 8:00:00 AM#), typMove.GetDependencyMinDate(typConnection))
            Assert.Equal(New Date?(#1/7/2027#), typMove.GetDependencyMaxDate(typConnection))
            Assert.Equal(4D, typMove.GetMoveItemsTotalTime(typConnection))
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A line's required date is printed in the short date format when no PURREQ_REQUIRED format is set (clsFormat.FormatDateValue).</summary>
    <Fact>
    Public Sub APurchaseRequestLinesRequiredDateIsPrintedAsAShortDate()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim typRequest As New cls_PurchaseRequest With {.Reference = "Workshop gloves", .RequestDate = New Date(2026, 5, 4), ._IsSundry = True}
        typRequest.PurchaseRequestLines = {New cls_PurchaseRequestLine With {.LineNumber = "1", .ProductDesc = "Gloves", .QtyRequested = 12, .RequiredDate = New Date(2026, 5, 18)}}
        Assert.Equal("PR0001", clsPurchaseRequest.InsertPurchaseRequest(typRequest, typConnection))

        Dim iPreviews As Integer
        Dim sPage As String = Assert.Single(ServicesPrintTests.PreviewMarkups(Sub() clsPrintPurchaseRequest.PrintPurchaseRequest(typRequest.ID, typConnection), iPreviews))

        Assert.Contains(">" & typConnection.mlpProcessor.FormatDate(New Date(2026, 5, 18), "DATE_Short") & "<", sPage)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
