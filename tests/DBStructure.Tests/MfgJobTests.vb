' Tests of saving, reading, updating and cancelling manufacturing jobs through clsMFGJob and its
' related classes. NewJob builds an unsaved scheduled job whose one process and one operation are
' linked by a temporary ID. NewReleasedJob seeds frame and tube stock rows and builds an issued
' job needing 4 tubes a frame, so stock effects can be traced with StockQty. Most tests insert a
' job, sometimes add rows straight through SQL, call the method under test, and check table rows
' and stock quantities. Every test ends by checking that the connection's message handler recorded
' nothing.
Imports DBConnector

''' <summary>Saving manufacturing jobs with their processes and operations, on the stand-in database.</summary>
Public Class MfgJobTests

    ''' <summary>Inserts a product row with the given code and returns its ID.</summary>
    Friend Shared Function SeedProduct(typConnection As clsConnectionVars, sCode As String) As Long
        ' Identity is read straight after the insert, so the ID returned is this product's.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}}))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A scheduled job for 10 of the product, with one process (a part) and one operation on it.</summary>
    Friend Shared Function NewJob(lProductID As Long, lPartID As Long, lStatusID As Long) As cls_MFG_Job
        ' Built in memory only, with the job number JOB-1 supplied rather than left to be
        ' generated.
        Dim typJob As New cls_MFG_Job With {.JobNumber = "JOB-1", .ProductID = lProductID, .Quantity = 10, .OriginalQuantity = 10, .OutstandingQuantity = 10, .StatusID = lStatusID,
                                            .WarehouseID = 3, .FGWarehouseID = 3, .JobDate = #3/1/2027#, .ScheduledStartDate = #3/2/2027#, .ScheduledFinishDate = #3/5/2027#, .DateRequired = #3/6/2027#}
        ' Process ID 7 is a temporary key. The operation refers to it through BOMNodeID, and the
        ' save is expected to re-point that link to the row it creates.
        typJob.Processes = {New cls_MFG_BOMProcess With {.ID = 7, .ProductID = lPartID, .Quantity = 4, .SortingPosition = 1}}
        typJob.OperationLines = {New cls_MFG_JobOperation With {.OperationNo = 10, .OperationDesc = "Cut", .BOMNodeID = 7, .ProductID = lPartID, .Quantity = 4, .SetupHours = 1, .FabricationHours = 2}}
        Return typJob
    End Function

    <Fact>
    Public Sub InsertedJobIsSavedWithItsProcessesAndOperations()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lFrame As Long = SeedProduct(typConnection, "FRAME")
        Dim lTube As Long = SeedProduct(typConnection, "TUBE")
        Dim typJob As cls_MFG_Job = NewJob(lFrame, lTube, lScheduledID)

        ' Writes the job with its processes and operations and fills typJob.ID.
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))

        Assert.True(typJob.ID > 0)
        ' A supplied number not yet used is kept.
        Assert.Equal("JOB-1", typJob.JobNumber)
        Dim rowJob As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [JobNumber], [Quantity], [ParentJobID], [TopMostJobID] FROM [MFG_Job] WHERE [ID] = " & typJob.ID).Tables(0).Rows(0)
        Assert.Equal("JOB-1", rowJob("JobNumber").ToString())
        Assert.Equal(10.0, CDbl(rowJob("Quantity")))
        ' A top job is its own parent and top-most job.
        Assert.Equal(typJob.ID, CLng(rowJob("ParentJobID")))
        Assert.Equal(typJob.ID, CLng(rowJob("TopMostJobID")))
        Dim dtProcess As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ID], [ProductID] FROM [MFG_JobProcess] WHERE [JobID] = " & typJob.ID).Tables(0)
        Assert.Equal(1, dtProcess.Rows.Count)
        ' The operation points at the process's new row, not the ID it had before the save.
        Dim dtOperation As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [BOMNodeID], [OperationDesc] FROM [MFG_JobOperation] WHERE [JobID] = " & typJob.ID).Tables(0)
        Assert.Equal(1, dtOperation.Rows.Count)
        ' BOMNodeID equals the new MFG_JobProcess ID, so the temporary 7 was replaced.
        Assert.Equal(CLng(dtProcess.Rows(0)("ID")), CLng(dtOperation.Rows(0)("BOMNodeID")))
        Assert.Equal("Cut", dtOperation.Rows(0)("OperationDesc").ToString())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A released job for 10 of the frame: process 0 is the frame itself, process 1 takes 4 tubes a frame. Stock rows for both in warehouse 3.</summary>
    Friend Shared Function NewReleasedJob(typConnection As clsConnectionVars, ByRef lFrame As Long, ByRef lTube As Long) As cls_MFG_Job
        ' The job gets the Issued status; the stock effects the callers check depend on it.
        Dim lReleasedID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Issued, ManageParameters.ReturnTypes.NumField1)
        lFrame = SeedProduct(typConnection, "FRAME")
        lTube = SeedProduct(typConnection, "TUBE")
        ' Both products get 100 in stock in warehouse 3, so StockQty finds a row for each.
        For Each lProductID In {lFrame, lTube}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 3, 100)", New Hashtable From {{"@ProductID", lProductID}}))
        Next
        Dim typJob As New cls_MFG_Job With {.JobNumber = "JOB-2", .ProductID = lFrame, .Quantity = 10, .OriginalQuantity = 10, .OutstandingQuantity = 10, .StatusID = lReleasedID,
                                            .WarehouseID = 3, .FGWarehouseID = 3, .JobDate = #3/1/2027#, .ScheduledStartDate = #3/2/2027#, .ScheduledFinishDate = #3/5/2027#}
        ' Process 1 is the top-level frame. Process 2 is its child through ParentID and needs 4
        ' tubes a frame, so 10 frames commit 40 tubes.
        typJob.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .ProductID = lFrame, .Quantity = 1, .SOHQuantity = 1, .TopLevel = 1},
                            New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .ProductID = lTube, .Quantity = 4, .SOHQuantity = 4, .SortingPosition = 1}}
        ' Empty arrays rather than Nothing, so the job has no operations or variance lines.
        typJob.OperationLines = {}
        typJob.VarianceLines = {}
        Return typJob
    End Function

    ''' <summary>Reads one quantity column of the product's stock row in warehouse 3.</summary>
    Private Shared Function StockQty(typConnection As clsConnectionVars, lProductID As Long, sColumn As String) As Decimal
        ' The column name is put inside brackets in the SQL text, and the first row is read. With
        ' no stock row, Rows(0) throws.
        Return CDec(typConnection.dbcConnector.GetDataSet("SELECT [" & sColumn & "] FROM [WMS_ProdWH] WHERE [WarehouseID] = 3 AND [ProductID] = " & lProductID).Tables(0).Rows(0)(0))
    End Function

    <Fact>
    Public Sub ReleasedJobPutsItsProductOnOrderAndCommitsItsMaterials()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFrame, lTube As Long
        Dim typJob As cls_MFG_Job = NewReleasedJob(typConnection, lFrame, lTube)

        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))

        ' 10 frames on order, the job's quantity.
        Assert.Equal(10D, StockQty(typConnection, lFrame, "MFGOnOrderQty"))
        ' 10 frames × 4 tubes = 40 committed.
        Assert.Equal(40D, StockQty(typConnection, lTube, "MFGCommittedQty"))
        ' The frame is the job's own product, not one of its materials.
        Assert.Equal(0D, StockQty(typConnection, lFrame, "MFGCommittedQty"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UpdatedJobReplacesItsCommitmentsWithTheNewQuantity()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFrame, lTube As Long
        Dim typJob As cls_MFG_Job = NewReleasedJob(typConnection, lFrame, lTube)
        ' One clsMFGJob instance serves both the insert and the update.
        Dim clsJob As New clsMFGJob(typConnection)
        Assert.True(clsJob.InsertMFG_Job(typJob, False, typConnection))
        ' As the job was saved: released, 10 outstanding, in warehouse 3.
        typJob._PreviousStatusID = typJob.StatusID
        typJob._PreviousOutstanding = 10
        typJob._PreviousWarehouseID = 3
        typJob._PreviousFGWarehouseID = 3
        typJob.Quantity = 6
        typJob.OutstandingQuantity = 6

        Assert.True(clsJob.UpdateMFG_Job(typJob, False, Nothing, Nothing))

        Assert.Equal(6.0, CDbl(typConnection.dbcConnector.GetDataSet("SELECT [Quantity] FROM [MFG_Job] WHERE [ID] = " & typJob.ID).Tables(0).Rows(0)(0)))
        ' 6 on order replaces 10, and 6 × 4 = 24 tubes replace 40. Adding rather than replacing
        ' would give 16 and 64.
        Assert.Equal(6D, StockQty(typConnection, lFrame, "MFGOnOrderQty"))
        Assert.Equal(24D, StockQty(typConnection, lTube, "MFGCommittedQty"))
        ' The processes are written afresh, not added to the old ones.
        Assert.Equal(2, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [MFG_JobProcess] WHERE [JobID] = " & typJob.ID).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RevisedStartOfAJobWithNoStoredStartIsSaved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim typJob As cls_MFG_Job = NewJob(SeedProduct(typConnection, "FRAME"), SeedProduct(typConnection, "TUBE"), lScheduledID)
        ' Saved before a start was scheduled.
        typJob.ScheduledStartDate = Nothing
        Dim clsJob As New clsMFGJob(typConnection)
        ' Inserted without a start, then given one before the update.
        Assert.True(clsJob.InsertMFG_Job(typJob, False, typConnection))
        typJob.ScheduledStartDate = #3/9/2027#

        ' The test expects the new start date to be written even though the stored start was
        ' empty.
        Assert.True(clsJob.UpdateMFG_JobOnly(typJob, typConnection, False, True))

        Assert.Equal(#3/9/2027#, CDate(typConnection.dbcConnector.GetDataSet("SELECT [ScheduledStartDate] FROM [MFG_Job] WHERE [ID] = " & typJob.ID).Tables(0).Rows(0)(0)))
        ' The call must leave no transaction open on the connection.
        Assert.False(typConnection.dbcConnector.IsInTransaction())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JobFlaggedForDateRecalcTakesItsRoutingsWorkCentre()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFrame, lTube As Long
        Dim typJob As cls_MFG_Job = NewReleasedJob(typConnection, lFrame, lTube)
        ' WELD is inserted straight into MFG_WorkCentre; only its ID matters, through the routing.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [MFG_WorkCentre] ([Code], [Description], [HoursDay]) VALUES ('WELD', 'Welding', 8)"))
        Dim lWeldingID As Long = typConnection.dbcConnector.Identity
        Dim typRouting As New cls_MFG_RoutingDetail With {.BatchSize = 1, .WorkCentreID = lWeldingID}
        typRouting.OperationLines = {}
        ' InsertMFG_RoutingDetail fills typRouting.ID, which the job then carries as RoutingID.
        Assert.True(clsRoutingDetail.InsertMFG_RoutingDetail(typRouting, typConnection))
        typJob.RoutingID = typRouting.ID
        Dim clsJob As New clsMFGJob(typConnection)
        Assert.True(clsJob.InsertMFG_Job(typJob, False, typConnection))
        ' The flag is set straight in the table after the insert; this is the state
        ' UpdateMFG_Job_WorkCentres acts on.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [MFG_Job] SET [RequireDateRecalc] = 1 WHERE [ID] = " & typJob.ID))

        Assert.True(clsJob.UpdateMFG_Job_WorkCentres(typJob.ID, typConnection))

        Dim rowJob As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [WorkCentreID], [RequireDateRecalc] FROM [MFG_Job] WHERE [ID] = " & typJob.ID).Tables(0).Rows(0)
        ' The job takes WELD from its routing, and the flag is cleared to 0.
        Assert.Equal(lWeldingID, CLng(rowJob("WorkCentreID")))
        Assert.Equal(0, CInt(rowJob("RequireDateRecalc")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FractionalJobQuantityIsPutOnOrderWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFrame, lTube As Long
        Dim typJob As cls_MFG_Job = NewReleasedJob(typConnection, lFrame, lTube)
        typJob.Quantity = 2.5
        typJob.OriginalQuantity = 2.5
        typJob.OutstandingQuantity = 2.5
        ' The thread culture is saved first and restored in Finally. It is reset even if the
        ' insert throws, so later code on this thread does not run under de-DE.
        Dim ciCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes 2.5 as 2,5, so this checks that the insert does not depend on the current
        ' decimal separator.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = ciCulture
        End Try

        ' 2.5 frames on order, and 2.5 × 4 = 10 tubes committed.
        Assert.Equal(2.5D, StockQty(typConnection, lFrame, "MFGOnOrderQty"))
        Assert.Equal(10D, StockQty(typConnection, lTube, "MFGCommittedQty"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SavedJobIsReadBackWithItsScrapCompletionAndVarianceLists()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lFrame As Long = SeedProduct(typConnection, "FRAME")
        Dim lTube As Long = SeedProduct(typConnection, "TUBE")
        ' The job is made from the frame's bill of materials and its routing.
        Dim typBOM As New cls_MFG_BOM With {.Name = "FRAME", .ProductID = lFrame, .DefaultEntry = 1}
        ' One top-level process for the frame, marked _IsNew.
        typBOM.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lFrame, .Quantity = 1, ._IsNew = True}}
        Assert.True(clsBOM.InsertMFG_BOM(typBOM, typConnection))
        ' BOMID ties the routing to the bill just saved; BudgetHours 3 is what the read-back
        ' checks.
        Dim typRouting As New cls_MFG_RoutingDetail With {.BOMID = typBOM.ID, .BatchSize = 1, .BudgetHours = 3}
        typRouting.OperationLines = {New cls_MFG_RoutingOperation With {.OperationNo = 10, .OperationDesc = "Cut", .ProductID = lTube, .Quantity = 4, .FabricationHours = 2}}
        Assert.True(clsRoutingDetail.InsertMFG_RoutingDetail(typRouting, typConnection))
        Dim typJob As cls_MFG_Job = NewJob(lFrame, lTube, lScheduledID)
        ' The job carries both IDs, so the read-back can return BOMDetails and RoutingDetails.
        typJob.BOMID = typBOM.ID
        typJob.RoutingID = typRouting.ID
        Dim clsJob As New clsMFGJob(typConnection)
        Assert.True(clsJob.InsertMFG_Job(typJob, False, typConnection))

        ' GetMFG_Job is called on the clsMFGJob built with the connection, so no connection is
        ' passed here.
        Dim typRead As cls_MFG_Job = clsJob.GetMFG_Job(typJob.ID)

        Assert.Equal("JOB-1", typRead.JobNumber)
        Assert.Equal(#3/5/2027#, typRead.ScheduledFinishDate)
        ' With its process, its bill of materials and its routing; the first process is named after the bill.
        Assert.Equal({lTube}, typRead.Processes.Select(Function(p) p.ProductID).ToArray)
        Assert.Equal(typBOM.ID, typRead.BOMDetails.ID)
        Assert.Equal(3.0, CDbl(typRead.RoutingDetails.BudgetHours))
        Assert.Equal("FRAME", typRead.Processes(0)._Description)
        ' The job's scrap, completion and variance lines (each naming its employee) read empty.
        Assert.Equal(0, New clsMFGJobScrap(typConnection).GetMFG_JobScrapLines(typJob.ID).Tables(0).Rows.Count)
        Assert.Equal(0, New clsMFGJobCompleteLine(typConnection).GetMFG_JobCompleteLines(typJob.ID).Tables(0).Rows.Count)
        Assert.Equal(0, New clsMFGJobVariance(typConnection).GetMFG_JobVariances(typJob.ID).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JobProductColourIsKeptOncePerJobObjectAndColour()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The IDs are fixed numbers; the test inserts no job, object or colour rows for them.
        Dim typColour As New cls_MFG_JobProductColour With {.JobID = 5, .ProductColourObjectID = 11, .ProductColourID = 21, .IsAllMaterials = 1}

        ' The first insert succeeds. The refused second insert shows that job, object and colour
        ' together must be unique.
        Assert.True(clsMFGJobProductColour.InsertMFG_JobProductColour(typConnection, typColour))
        ' The same object and colour again for the job is refused.
        Assert.False(clsMFGJobProductColour.InsertMFG_JobProductColour(typConnection, New cls_MFG_JobProductColour With {.JobID = 5, .ProductColourObjectID = 11, .ProductColourID = 21}))

        ' ifExistsMFG_JobProductColour finds the saved row from the same object.
        Assert.True(clsMFGJobProductColour.ifExistsMFG_JobProductColour(typColour, typConnection))
        ' For job 5 the list holds the one row, with colour 21 reported as
        ' ChangeToProductColourID.
        Dim lstColours As List(Of clsJobProductSubstitution) = clsMFGJobProductColour.GetMFG_JobSummaryColour_list(5, False, typConnection)
        Assert.Equal(1, lstColours.Count)
        Assert.Equal(11L, lstColours(0).ProductColourObjectID)
        Assert.Equal(21L, lstColours(0).ChangeToProductColourID)
        ' A job with no rows gives an empty list rather than Nothing, so Count can be read.
        Assert.Equal(0, clsMFGJobProductColour.GetMFG_JobSummaryColour_list(6, False, typConnection).Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ColourChangeOfAJobSubstitutesItsPartAndMovesTheCommitment()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFrame, lTube As Long
        Dim typJob As cls_MFG_Job = NewReleasedJob(typConnection, lFrame, lTube)
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))
        ' The tube is object 11 in material 5, colour 21; the same tube in colour 22 is its substitute.
        Dim lBlueTube As Long = SeedProduct(typConnection, "TUBE-BLUE")
        ' One statement tags both products as object 11 in material 5. CASE gives the tube colour
        ' 21 and the blue tube 22, and both are made active.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [ProductColourObjectID] = 11, [ProductMaterialID] = 5, [ProductColourID] = CASE WHEN [ID] = @Tube THEN 21 ELSE 22 END, [Active] = 1 WHERE [ID] IN (@Tube, @Blue)",
                                                       New Hashtable From {{"@Tube", lTube}, {"@Blue", lBlueTube}}))
        ' Asks for colour 21 of object 11 in material 5 to change to colour 22.
        Dim typColour As New cls_MFG_JobProductColour With {.JobID = typJob.ID, .ProductColourObjectID = 11, .ProductMaterialID = 5, .ProductColourID = 21, ._ChangeToProductColourID = 22}

        ' Expected to find the product with the same object and material in colour 22, swap it
        ' into the job's process, and move the commitment with it.
        Assert.True(clsMFGJobProductColour.JobProductColour_ProcessSubstitutions(typColour, typConnection, False))

        ' The job's process now names the blue tube.
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [MFG_JobProcess] WHERE [ProductID] = " & lBlueTube & " AND [JobID] = " & typJob.ID).Tables(0).Rows.Count)
        Assert.Equal(0D, StockQty(typConnection, lTube, "MFGCommittedQty"))
        ' All 40 committed tubes move: 0 remain on the old tube and 40 sit on the blue one.
        Assert.Equal(40D, StockQty(typConnection, lBlueTube, "MFGCommittedQty"))
        ' No tube in colour 23: the change is refused before anything is written.
        Assert.False(clsMFGJobProductColour.JobProductColour_ProcessSubstitutions(New cls_MFG_JobProductColour With {.JobID = typJob.ID, .ProductColourObjectID = 11, .ProductMaterialID = 5, .ProductColourID = 22, ._ChangeToProductColourID = 23}, typConnection, False))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickJobOfAnMfgJobIsNumberedAfterItAndReadWithItsLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lFrame As Long = SeedProduct(typConnection, "FRAME")
        Dim lTube As Long = SeedProduct(typConnection, "TUBE")
        Dim typJob As cls_MFG_Job = NewJob(lFrame, lTube, lScheduledID)
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))
        ' _JobNumber is copied from the job; the test expects the pick number to start with it and
        ' a dash.
        Dim typPick As New cls_MFG_PickJob With {.JobID = typJob.ID, ._JobNumber = typJob.JobNumber, .WarehouseID = 3, .PickDate = #3/2/2027#, .PickQty = 10,
                                              .StatusID = CLng(clsPickJobStatusVar.GetValue(eBatchPickJobStatus.PickGenerated, typConnection))}
        typPick.PickJobLines.Add(New cls_MFG_PickJobLine With {.LineNumber = "1", .ProductID = lTube, .Quantity = 40, .SOHQuantity = 40})
        Dim clsPick As New clsPickJob(typConnection)

        ' The insert fills typPick.ID, which is used to read the pick job back.
        Assert.True(clsPick.InsertMFG_PickJob(typPick, False, False, typConnection))

        Dim typRead As cls_MFG_PickJob = clsPick.GetMFG_PickJob(typPick.ID)
        ' Only the prefix is checked; the part after JOB-1- is left open.
        Assert.StartsWith("JOB-1-", typRead.PickNumber)
        ' GetMFG_PickJob returns the header. PopulatePickJobLines is called separately to fill
        ' PickJobLines, including the product code.
        Assert.True(clsPickJobLine.PopulatePickJobLines(typRead, typConnection))
        Assert.Equal(1, typRead.PickJobLines.Count)
        Assert.Equal(40.0, typRead.PickJobLines(0).Quantity)
        ' _ProductCode comes from the product row seeded as TUBE.
        Assert.Equal("TUBE", typRead.PickJobLines(0)._ProductCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SavedJobKeepsItsUsedPartsAndVariancesAndReplacesThemOnTheNextSave()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lFrame As Long = SeedProduct(typConnection, "FRAME")
        Dim lTube As Long = SeedProduct(typConnection, "TUBE")
        Dim lSteelTube As Long = SeedProduct(typConnection, "STEELTUBE")
        Dim typJob As cls_MFG_Job = NewJob(lFrame, lTube, lScheduledID)
        ' 4 tubes of lot T1 picked and used; the tube is swapped for the steel one on 4 of them.
        typJob.CompletionPartsUsed.Add(New cls_MFG_JobPartsUsed With {.ProductID = lTube, .SerialBatch = "T1", .PickedQty = 4, .UsedQty = 4})
        ' The variance records 4 tubes swapped for 4 steel tubes.
        typJob.VarianceLines = {New cls_MFG_JobVariance With {.ProductID = lTube, .NewProductID = lSteelTube, .Quantity = 4, .NewQuantity = 4, .DateChanged = #3/2/2027#}}
        Dim clsJob As New clsMFGJob(typConnection)

        ' One insert writes the job, its used parts and its variance lines.
        Assert.True(clsJob.InsertMFG_Job(typJob, False, typConnection))

        Dim dtUsed As DataTable = New clsMFGJobPartsUsed(typConnection).GetJobPartsUsed(typJob.ID).Tables(0)
        Assert.Equal(1, dtUsed.Rows.Count)
        Assert.Equal("T1", dtUsed.Rows(0)("SerialBatch").ToString)
        Dim clsVariance As New clsMFGJobVariance(typConnection)
        ' A new job object with only the ID set, so the variance lines come from the table, not
        ' from typJob.
        Dim typRead As New cls_MFG_Job With {.ID = typJob.ID}
        clsVariance.PopulateVarianceLines(typRead)
        Assert.Equal(1, typRead.VarianceLines.Length)
        Assert.Equal(lSteelTube, typRead.VarianceLines(0).NewProductID)
        ' Saved again with the variance now on 2 tubes: the old line goes.
        typJob.VarianceLines(0).Quantity = 2
        typJob.VarianceLines(0).NewQuantity = 2
        ' SaveVariances is expected to remove the old line for 4, leaving a single line for 2.
        Assert.True(clsVariance.SaveVariances(typJob))
        Assert.Equal({2.0}, clsVariance.GetMFG_JobVariances(typJob.ID).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Quantity"))).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OffsiteOperationKeepsItsExternalMovementsAcrossTheSave()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lFrame As Long = SeedProduct(typConnection, "FRAME")
        Dim lTube As Long = SeedProduct(typConnection, "TUBE")
        Dim typJob As cls_MFG_Job = NewJob(lFrame, lTube, lScheduledID)
        ' The tubes are galvanised off site (operation 5 as the screen numbers it): 1 ready to go, 2 there now.
        typJob.OperationLines = {typJob.OperationLines(0),
                                 New cls_MFG_JobOperation With {.ID = 5, .OperationNo = 20, .OperationDesc = "Galvanise", .ProductID = lTube, .Quantity = 4, ._Offsite = YesNoType.Yes}}
        ' OperationID 5 matches the galvanising operation's temporary ID, which the save is
        ' expected to replace with that operation's new row ID.
        typJob.ExternalMovementLines = {New cls_MFG_JobExtMovement With {.OperationID = 5, .ReadyQty = 1, .OffsiteQty = 2, .DateRequired = #3/3/2027#}}
        Dim clsJob As New clsMFGJob(typConnection)

        Assert.True(clsJob.InsertMFG_Job(typJob, False, typConnection))

        Dim typRead As New cls_MFG_Job With {.ID = typJob.ID}
        ' Call is needed to invoke a method on a New expression as a statement in Visual Basic.
        Call New clsMFGJobExtMovement(typConnection).PopulateExtMovementLines(typRead)
        Assert.Equal(1, typRead.ExternalMovementLines.Length)
        ' The movement now points at the saved galvanising operation; one tube is still to be sent.
        Dim dtvMovements As DataView = New clsMFGJobExtMovement(typConnection).GetMFGJobExtMovements(typJob.ID)
        Assert.Equal("Galvanise", dtvMovements(0)("OperationDesc").ToString)
        Assert.Equal(1.0, CDbl(dtvMovements(0)("PendingQty")))
        Assert.Equal(#3/3/2027#, typRead.ExternalMovementLines(0).DateRequired)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CancelledPickJobOfAnMfgJobReleasesTheBinsItReserved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lFrame As Long = SeedProduct(typConnection, "FRAME")
        Dim lTube As Long = SeedProduct(typConnection, "TUBE")
        Dim typJob As cls_MFG_Job = NewJob(lFrame, lTube, lScheduledID)
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))
        ' Bin A01 in warehouse 3, and Identity gives its ID for the batch-bin row.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code], [WarehouseID]) VALUES ('A01', 3)"))
        Dim lBinID As Long = typConnection.dbcConnector.Identity
        ' Lot T1 of the tube in that bin, with 100 in stock. Its ReservedQty is what the pick
        ' changes.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, 3, 'T1', @BinID, 100)",
                                                       New Hashtable From {{"@ProductID", lTube}, {"@BinID", lBinID}}))
        Dim lBatchBinID As Long = typConnection.dbcConnector.Identity
        Dim typPick As New cls_MFG_PickJob With {.JobID = typJob.ID, ._JobNumber = typJob.JobNumber, .WarehouseID = 3, .PickDate = #3/2/2027#, .PickQty = 10,
                                              .StatusID = CLng(clsPickJobStatusVar.GetValue(eBatchPickJobStatus.PickGenerated, typConnection))}
        ' The tubes are picked in packs of 4.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, 9, 4)", New Hashtable From {{"@ProductID", lTube}}))
        ' ProductUOMID is the ID of the ProdAltUOM row just inserted; 10 packs of 4 give the
        ' line's 40 in stock units.
        typPick.PickJobLines.Add(New cls_MFG_PickJobLine With {.LineNumber = "1", .ProductID = lTube, .ProductUOMID = typConnection.dbcConnector.Identity, .Quantity = 10, .SOHQuantity = 40, ._UOMConvQty = 4})
        ' The batch-bin line takes 10 from lot T1 in bin A01, found by its ProdWHBatchBin ID.
        typPick.PickJobLines(0).BatchBinLines.Add(New cls_MFG_PickJobBatchBin With {.ProductID = lTube, .SerialBatch = "T1", .BinLocationID = lBinID, .ProdWHBatchBinID = lBatchBinID, .Quantity = 10})
        Dim clsPick As New clsPickJob(typConnection)
        Assert.True(clsPick.InsertMFG_PickJob(typPick, False, False, typConnection))
        ' A lambda, so the same read can be repeated after the cancel.
        Dim ReservedQty = Function() CDec(typConnection.dbcConnector.GetDataSet("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID).Tables(0).Rows(0)(0))
        ' 10 packs × 4 = 40 reserved on the bin.
        Assert.Equal(40D, ReservedQty())

        ' Cancelling must release the reservation and remove the pick job with its batch-bin
        ' lines.
        Assert.True(clsPick.CancelPickJob(typPick.ID, typConnection))

        Assert.Equal(0D, ReservedQty())
        ' A pick job that is no longer found reads back with ID 0.
        Assert.Equal(0L, clsPick.GetMFG_PickJob(typPick.ID).ID)
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [MFG_PickJobBatchBin] WHERE [PickJobID] = " & typPick.ID).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JobCancelledWithoutItsChildJobsLeavesThemAsTheyWere()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Cancelled, ManageParameters.ReturnTypes.NumField1)
        Dim typJob As cls_MFG_Job = NewJob(SeedProduct(typConnection, "FRAME"), SeedProduct(typConnection, "TUBE"), lScheduledID)
        Dim clsJob As New clsMFGJob(typConnection)
        Assert.True(clsJob.InsertMFG_Job(typJob, False, typConnection))
        ' A sub-job hangs off the job.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [MFG_Job] ([JobNumber], [StatusID], [ParentJobID], [TopMostJobID]) VALUES ('JOB-1-1', @StatusID, @JobID, @JobID)",
                                                       New Hashtable From {{"@StatusID", lScheduledID}, {"@JobID", typJob.ID}}))
        Dim lSubJobID As Long = typConnection.dbcConnector.Identity

        ' Called with False; the test expects a single space as the result and the sub-job left
        ' untouched.
        Assert.Equal(" ", clsJob.MFGJobCancel(typJob.ID, False))

        ' Reads one job's status straight from the table, for the job and its sub-job alike.
        Dim StatusOf = Function(lID As Long) CLng(typConnection.dbcConnector.GetDataSet("SELECT [StatusID] FROM [MFG_Job] WHERE [ID] = " & lID).Tables(0).Rows(0)(0))
        Assert.Equal(lCancelledID, StatusOf(typJob.ID))
        Assert.Equal(lScheduledID, StatusOf(lSubJobID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NegativeStockOfAJobIsFixedUpToItsShortfallOnly()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lTube As Long = SeedProduct(typConnection, "TUBE")
        Dim typJob As cls_MFG_Job = NewJob(SeedProduct(typConnection, "FRAME"), lTube, lScheduledID)
        Dim clsJob As New clsMFGJob(typConnection)
        Assert.True(clsJob.InsertMFG_Job(typJob, False, typConnection))
        ' The tube's lines are 2, -3 and -4: 5 short in all.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [MFG_JobProcess] SET [Quantity] = 2, [SOHQuantity] = 2 WHERE [JobID] = " & typJob.ID))
        For Each decQty As Decimal In {-3D, -4D}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [MFG_JobProcess] ([JobID], [ProductID], [Quantity], [SOHQuantity]) VALUES (@JobID, @ProductID, @Qty, @Qty)",
                                                           New Hashtable From {{"@JobID", typJob.ID}, {"@ProductID", lTube}, {"@Qty", decQty}}))
        Next

        ' The test expects 0 back. Raising the negatives by 5 in all brings the net to 0, whereas
        ' raising each line to 0 would leave 2.
        Assert.Equal(0L, clsJob.MFGJobNegativeStock(typJob.ID, True, False))

        ' Negative lines are raised only as far as the shortfall: the tube nets to 0, not above.
        Assert.Equal(0D, CDec(typConnection.dbcConnector.GetDataSet("SELECT SUM([Quantity]) FROM [MFG_JobProcess] WHERE [ProductID] = " & lTube).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PartStillToPickIsLookedForInEachOfItsBinRanges()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lTube As Long = SeedProduct(typConnection, "TUBE")
        Dim typJob As cls_MFG_Job = NewJob(SeedProduct(typConnection, "FRAME"), lTube, lScheduledID)
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))
        ' Bins A01, B01 and WIP; the tube's two ranges are A01 (1 in stock) and then B01 (9 in stock).
        Dim lBins(2) As Long
        For i As Integer = 0 To 2
            ' The bin code is picked from an inline array by index, and each ID is read from
            ' Identity straight after its insert.
            Assert.True(dbc.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code]) VALUES (@Code)", New Hashtable From {{"@Code", {"A01", "B01", "WIP"}(i)}}))
            lBins(i) = dbc.Identity
        Next
        ' A new warehouse whose WIP bin is the third bin, and the job is moved into it.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description], [WIPBinLocationID]) VALUES ('MAIN', 'Main', @WIP)", New Hashtable From {{"@WIP", lBins(2)}}))
        typJob.WarehouseID = dbc.Identity
        typJob.WorkCentreID = 0
        ' The tube's stock row in the new warehouse, with A01 as its bin. Its ID keys the bin
        ' ranges below.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, @WH, @A01, 10)",
                                New Hashtable From {{"@ProductID", lTube}, {"@WH", typJob.WarehouseID}, {"@A01", lBins(0)}}))
        Dim lProdWHID As Long = dbc.Identity
        For i As Integer = 0 To 1
            ' Each range covers one bin, from and to the same: rank 1 is A01 and rank 2 is B01.
            Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWHBinRange] ([ProductWarehouseID], [Ranking], [BinLocationFromID], [BinLocationToID]) VALUES (@ProdWHID, @Rank, @Bin, @Bin)",
                                    New Hashtable From {{"@ProdWHID", lProdWHID}, {"@Rank", i + 1}, {"@Bin", lBins(i)}}))
            ' Batch-bin stock of 1 in A01 and 9 in B01, taken from an inline array indexed by the
            ' loop counter.
            Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, @WH, @Bin, @Qty)",
                                    New Hashtable From {{"@ProductID", lTube}, {"@WH", typJob.WarehouseID}, {"@Bin", lBins(i)}, {"@Qty", {1D, 9D}(i)}}))
        Next
        ' 4 tubes are used and none picked yet.
        Assert.True(dbc.ExecSQL("INSERT INTO [MFG_JobPartsUsed] ([JobID], [ProductID], [SerialBatch], [PickedQty], [UsedQty]) VALUES (@JobID, @ProductID, '', 0, 4)",
                                New Hashtable From {{"@JobID", typJob.ID}, {"@ProductID", lTube}}))
        ' The in-memory list is emptied, so the only parts-used line is the row inserted above.
        typJob.CompletionPartsUsed.Clear()

        ' The message history is the assertion's text, so a failure shows what was logged.
        Assert.True(New clsMFGJobPartsUsed(typConnection).SaveJobPartsUsed(typJob, False, False, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The 4 come out of the ranges' bins, and the line is picked in full.
        Assert.Equal(6D, CDec(dbc.GetDataSet("SELECT SUM([SOHQty]) FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] IN (" & lBins(0) & ", " & lBins(1) & ")").Tables(0).Rows(0)(0)))
        ' PickedQty rises from 0 to the full UsedQty of 4.
        Assert.Equal(4D, CDec(dbc.GetDataSet("SELECT [PickedQty] FROM [MFG_JobPartsUsed] WHERE [JobID] = " & typJob.ID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
