' Works out a manufacturing job's material commitments and applies them to warehouse stock,
' reports package and putaway state, and expands a job's bill of materials into nested sub-jobs.
' GetJobCommittments sums a job's process and variance quantities per product straight from the
' database. ReApplyCommittments instead builds a picking parts list and adds each quantity to the
' product's warehouse row. GetSubJobs walks the job's process array and calls GetSubJobProcesses
' to cut out each sub-assembly's part of that array. It then calls itself on each new sub-job,
' sharing one ByRef sorting counter across all levels.
Imports DBConnector.DataBaseConstants
Imports System.Math
Imports DBConnector.DBConnection
Imports DBConnector.Enums
Imports System.Text.RegularExpressions
Imports CentralHandlerLibrary.Handler
Imports System.Web
Imports DBStructure.clsMFGJob
Imports DBConnector
Imports CommonLibrary.CommonFunc
Imports DevExpress.DataProcessing.InMemoryDataProcessor
Imports CentralHandlerLibrary
Imports DBConnector.Enums.CustomFieldIDX
Imports ManageParameters

Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails

#Region "Get Job Commitments"
    ''' <summary>
    ''' Returns one row per product with the summed quantity still committed to the job, or an empty
    ''' view with the same columns if the query fails. Only jobs whose status is Issued or
    ''' PartialCompletion give rows, so a job in any other status yields an empty result.
    ''' </summary>
    Public Function GetJobCommittments(ByVal lJobID As Long) As DataView
        Try
            Dim dsMFGJob As DataSet
            Dim strSQL As String = ""
            Dim strStatus As String = ""
            ' The two status IDs are joined into a comma list for the SQL IN clauses below, so all
            ' three unioned queries filter on the same statuses.
            strStatus = Val(clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Issued))
            strStatus &= ", " & clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.PartialCompletion)

            'Get the Main Production Job Commitments, Add the SOH and Decrement by Pick Line Committments 
            strSQL = "SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID " & vbCrLf
            strSQL = strSQL & " FROM (" & vbCrLf

            'This first query is to calculate the committed qty, so we subtract what we have produced.
            strSQL = strSQL & "SELECT" & vbCrLf
            ' The per-unit quantity on each process line is scaled by the job's outstanding
            ' quantity. For example, 2 per unit with 5 outstanding commits 10.
            strSQL = strSQL & "  (MFG_JobProcess.SOHQuantity * MFG_Job.OutstandingQuantity) AS SOHQuantity" & vbCrLf
            strSQL = strSQL & ", MFG_JobProcess.ProductID " & vbCrLf
            strSQL = strSQL & ", MFG_Job.WarehouseID" & vbCrLf
            strSQL = strSQL & "FROM MFG_JobProcess" & vbCrLf
            strSQL = strSQL & "INNER JOIN MFG_Job ON MFG_Job.ID = MFG_JobProcess.JobID" & vbCrLf
            strSQL = strSQL & "WHERE MFG_JobProcess.TopLevel = 0 AND MFG_Job.ID = " & lJobID & "AND MFG_Job.StatusID IN (" & strStatus & ")" & vbCrLf & vbCrLf

            'This query is to add any new products we may be adding to the BOM and that would be applied to the job committments.
            strSQL = strSQL & "UNION ALL" & vbCrLf & vbCrLf
            strSQL = strSQL & "SELECT" & vbCrLf
            ' Variance types 1 and 2 add their unallocated remainder. Type 1 books it against
            ' NewProductID and type 2 against ProductID. For example, quantity 4 with 1 allocated
            ' adds 3.
            strSQL = strSQL & vbTab & "(MFG_JobVariance.Quantity - MFG_JobVariance.AmountAllocated) AS SOHQuantity" & vbCrLf
            strSQL = strSQL & vbTab & ", CASE WHEN MFG_JobVariance.VariationType = 1 THEN" & vbCrLf
            strSQL = strSQL & vbTab & vbTab & "MFG_JobVariance.NewProductID" & vbCrLf
            strSQL = strSQL & vbTab & "ELSE" & vbCrLf
            strSQL = strSQL & vbTab & vbTab & "MFG_JobVariance.ProductID" & vbCrLf
            strSQL = strSQL & vbTab & "END AS ProductID" & vbCrLf
            strSQL = strSQL & vbTab & ", MFG_Job.WarehouseID" & vbCrLf
            strSQL = strSQL & "FROM MFG_JobVariance" & vbCrLf
            strSQL = strSQL & "INNER JOIN MFG_Job ON MFG_Job.ID = MFG_JobVariance.JobID" & vbCrLf
            strSQL = strSQL & "WHERE MFG_JobVariance.VariationType IN(1,2) AND MFG_Job.ID = " & lJobID & "AND MFG_Job.StatusID IN (" & strStatus & ")" & vbCrLf & vbCrLf

            strSQL = strSQL & " UNION ALL " & vbCrLf
            strSQL = strSQL & "SELECT"
            ' This branch takes the same type 1 remainder off the original ProductID. A type 1
            ' variance therefore moves the commitment from the old product to the new one: +3 on
            ' the new product and -3 on the old.
            strSQL = strSQL & "  (MFG_JobVariance.Quantity - MFG_JobVariance.AmountAllocated) * -1 AS SOHQuantity" & vbCrLf
            strSQL = strSQL & ", MFG_JobVariance.ProductID" & vbCrLf
            strSQL = strSQL & ", MFG_Job.WarehouseID" & vbCrLf
            strSQL = strSQL & "FROM MFG_JobVariance " & vbCrLf
            strSQL = strSQL & "INNER JOIN MFG_Job ON MFG_Job.ID = MFG_JobVariance.JobID " & vbCrLf
            strSQL = strSQL & "WHERE MFG_JobVariance.VariationType = 1 AND MFG_Job.ID = " & lJobID & "AND MFG_Job.StatusID IN (" & strStatus & ")" & vbCrLf
            strSQL = strSQL & " ) AS Lines" & vbCrLf
            ' Zero lines are dropped before grouping. Products whose lines net to zero across
            ' branches still return a row with 0, and WarehouseID plays no part in the grouping.
            strSQL = strSQL & " WHERE SOHQuantity <> 0 " & vbCrLf
            strSQL = strSQL & " GROUP BY ProductID " & vbCrLf

            dsMFGJob = _dbcConnector.GetDataSet(strSQL)

            'Test the returned dataset
            Select Case _dbcConnector.DatasetIsEmpty(dsMFGJob)
                Case TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' On a database error the caller still gets a usable, empty view with
                    ' ProductID and SOHQuantity columns rather than Nothing.
                    Return InitialiseCommitDataView()
            End Select
            ' Every non-error result, including an empty one, is returned as a view over the first
            ' table of the result set.
            Return New DataView(dsMFGJob.Tables(0))
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return InitialiseCommitDataView()
        End Try
    End Function

    ''' <summary>
    ''' Builds an empty view whose columns match the commitment query's output, so error paths
    ''' return something callers can read the same way.
    ''' </summary>
    Private Function InitialiseCommitDataView() As DataView
        Dim dvJobCommits As New DataView
        Try
            Dim dsJobCommit As New DataSet
            Dim dtJCommit As New DataTable("Table")
            dtJCommit.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dtJCommit.Columns.Add(New DataColumn("SOHQuantity", GetType(Decimal)))
            dsJobCommit.Tables.Add(dtJCommit)
            dvJobCommits = New DataView(dtJCommit)

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dvJobCommits
    End Function

    ''' <summary>
    ''' Adds each non-zero part quantity from the job's picking parts list to the committed quantity
    ''' of that product at the job's warehouse. Rows go to the forecast column when bIsForecast is
    ''' set and to the standard column otherwise.
    ''' </summary>
    Public Function ReApplyCommittments(ByVal typMFGJob As cls_MFG_Job, ByVal bIsForecast As Boolean) As Boolean
        Try
            Dim bRet As Boolean
            Dim strSQL As String = ""
            Dim dvJobCommits As DataView
            Dim lCount As Integer

            Dim typVar As New clsMFGJobVariance(_typConnection)

            ' Variance lines are loaded onto the job before the parts list is built from that same
            ' job object.
            typVar.PopulateVarianceLines(typMFGJob)

            ' The parts list is calculated for the job's full Quantity.
            dvJobCommits = GetPickJobPartsList(typMFGJob, True, typMFGJob.Quantity)
            dvJobCommits.RowFilter = "Quantity <> 0 "

            ' With no non-zero lines there is nothing to update, and the call counts as success.
            If dvJobCommits.Count = 0 Then Return True
            For lCount = 0 To dvJobCommits.Count - 1
                strSQL = " UPDATE WMS_ProdWH "
                If bIsForecast Then
                    ' Invariant culture keeps the decimal separator a point in the SQL text, so
                    ' 1.5 never becomes "1,5" under a comma-decimal locale.
                    strSQL &= "   SET FcstMFGCommittedQty = FcstMFGCommittedQty + " & CDec(dvJobCommits(lCount)("Quantity")).ToString(System.Globalization.CultureInfo.InvariantCulture)
                Else
                    strSQL &= "   SET MFGCommittedQty = MFGCommittedQty + " & CDec(dvJobCommits(lCount)("Quantity")).ToString(System.Globalization.CultureInfo.InvariantCulture)
                End If

                strSQL &= " WHERE ProductID = " & dvJobCommits(lCount)("ProductID")
                strSQL &= " AND WarehouseID = " & typMFGJob.WarehouseID

                ' Each product is updated by its own call, and the loop stops at the first
                ' failure. Updates executed before that point are not undone here.
                bRet = _dbcConnector.ExecTransaction(strSQL)
                If Not bRet Then Exit For
            Next
            ' The result is that of the last update run. If an exception occurs, the function ends
            ' without a Return and gives False.
            Return bRet
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns an INNER JOIN fragment that limits a caller's query on WMS_ProdWHBatchBin to the
    ''' finished-goods batches this job completed but has not yet packed. The caller's query must
    ''' contain that table under that name.
    ''' </summary>
    Public Function GetSQL_PackageExtraJoins(ByVal typMFGJob As cls_MFG_Job, ByVal lBinLocationID As Long) As String
        Dim strExtraJoins As String = ""
        Try
            ' The fixed -1 principal and the 0 grade are constants, so only stock rows with
            ' PrincipalID -1 can match the join.
            Dim lPrincipal As Long = -1

            strExtraJoins = "INNER JOIN ( SELECT " & vbCrLf
            ' Remaining quantity is completed minus packed, taken per serial/batch and use-by
            ' date. For example, 10 completed and 6 on undespatched packages leaves 4, and a batch
            ' with no package lines keeps its full 10.
            strExtraJoins &= "  ISNULL(CompleteLines.Quantity,0) - ISNULL(PackageLines.Quantity,0) AS Quantity " & vbCrLf
            strExtraJoins &= ", CompleteLines.SerialBatch " & vbCrLf
            strExtraJoins &= ", 0 AS GradeID " & vbCrLf
            strExtraJoins &= ", CompleteLines.UseByDate "
            strExtraJoins &= ", " & typMFGJob.ProductID & " AS ProductID " & vbCrLf
            strExtraJoins &= ", " & typMFGJob.FGWarehouseID & " AS WarehouseID " & vbCrLf
            strExtraJoins &= ", " & lPrincipal & " AS PrincipalID " & vbCrLf
            strExtraJoins &= ", " & lBinLocationID & " AS BinLocationID " & vbCrLf
            strExtraJoins &= " FROM "
            strExtraJoins &= " ("
            strExtraJoins &= "     SELECT "
            strExtraJoins &= "         SUM(MFG_JobCompleteLine.Quantity) AS Quantity "
            strExtraJoins &= "       , MFG_JobCompleteLine.SerialBatch " & vbCrLf
            strExtraJoins &= "       , MFG_JobCompleteLine.UseByDate " & vbCrLf
            strExtraJoins &= "     FROM MFG_JobCompleteLine " & vbCrLf
            strExtraJoins &= "     WHERE JobID = " & typMFGJob.ID & vbCrLf
            strExtraJoins &= "     GROUP BY SerialBatch, UseByDate "
            strExtraJoins &= " ) AS CompleteLines " & vbCrLf
            strExtraJoins &= " LEFT JOIN ( " & vbCrLf
            strExtraJoins &= "        SELECT SUM(Quantity) AS Quantity " & vbCrLf
            strExtraJoins &= "       , SerialBatch " & vbCrLf
            strExtraJoins &= "       , UseByDate " & vbCrLf
            strExtraJoins &= "       FROM WMS_PackageLine " & vbCrLf
            ' Only packages not yet despatched and linked to this job through MFG_JobPackage
            ' reduce the completed quantity.
            strExtraJoins &= "       INNER JOIN WMS_Package ON (WMS_Package.ID = WMS_PackageLine.PackageID AND WMS_Package.IsDespatched=0)" & vbCrLf
            strExtraJoins &= "       INNER JOIN MFG_JobPackage ON MFG_JobPackage.PackageID = WMS_PackageLine.PackageID " & vbCrLf
            strExtraJoins &= "       WHERE MFG_JobPackage.JobID = " & typMFGJob.ID & vbCrLf
            strExtraJoins &= "       GROUP BY WMS_PackageLine.SerialBatch, WMS_PackageLine.UseByDate "
            strExtraJoins &= " ) AS PackageLines ON PackageLines.SerialBatch = CompleteLines.SerialBatch "
            ' Use-by dates match when equal or when both are NULL, because a plain equality never
            ' matches NULL dates.
            strExtraJoins &= "  AND (PackageLines.UseByDate = CompleteLines.UseByDate OR (PackageLines.UseByDate IS NULL AND CompleteLines.UseByDate IS NULL)) " & vbCrLf
            strExtraJoins &= "  WHERE ISNULL(CompleteLines.Quantity,0) - ISNULL(PackageLines.Quantity,0) <> 0 "
            ' The derived table carries the job's product, its FG warehouse and the given bin as
            ' constants, so it only matches stock rows for that product, warehouse and bin.
            strExtraJoins &= " ) AS JoinTable ON JoinTable.ProductID = WMS_ProdWHBatchBin.ProductID " & vbCrLf
            strExtraJoins &= " AND JoinTable.PrincipalID = WMS_ProdWHBatchBin.PrincipalID " & vbCrLf
            strExtraJoins &= " AND JoinTable.WarehouseID = WMS_ProdWHBatchBin.WarehouseID " & vbCrLf
            strExtraJoins &= " AND JoinTable.BinLocationID = WMS_ProdWHBatchBin.BinLocationID " & vbCrLf
            strExtraJoins &= " AND JoinTable.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbCrLf
            strExtraJoins &= " AND (JoinTable.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (JoinTable.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) "

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strExtraJoins
    End Function

#End Region

#Region "Package Related"
    ''' <summary>
    ''' Inserts one MFG_JobPackage link row per package and stops at the first insert that fails.
    ''' The result is the last insert's outcome, and an empty list runs no insert and returns False.
    ''' </summary>
    Public Function SaveJobPackages(ByVal lJobID As Long, ByVal lstPackages As List(Of cls_WMS_Package)) As Boolean
        Try
            Dim strSQL As String = ""
            Dim lCount As Integer
            For lCount = 0 To lstPackages.Count - 1
                strSQL = "INSERT INTO MFG_JobPackage(JobID, PackageID)"
                strSQL &= " VALUES(" & lJobID & ", " & lstPackages(lCount).ID & ")"
                SaveJobPackages = _dbcConnector.ExecTransaction(strSQL)
                If Not SaveJobPackages Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Sub UnlockJob(ByVal lJobID As Long)
        Try
            ' The lock type ID is resolved from the record-lock parameter table for manufacturing
            ' jobs, then the record lock is released for the job ID.
            clsRecordLock.UnLockRecord(_prmParam.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, eRecordLockType.Job_MFG), lJobID, _typConnection)
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Queries for an issued putaway linked to the job and maps the dataset check onto a Boolean.
    ''' </summary>
    Public Function IsJobInPutaway(ByVal lJobID As Long) As Boolean
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT TOP 1 ID FROM WMS_PutAway WHERE MfgJobID = " & lJobID
            strSQL &= " AND StatusID = " & clsParamVar.GetID(_typConnection, "PUT_AWAY_STATUS", ePutawayStatus.Issued)
            Dim dsPutAway As DataSet

            dsPutAway = _dbcConnector.GetDataSet(strSQL)
            'Test the returned dataset
            Select Case _dbcConnector.DatasetIsEmpty(dsPutAway)
                ' An error result, a True result from the emptiness check and any exception all
                ' return True. Only a False result returns False.
                Case TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True

                Case TrueFalseErrorType.True
                    Return True

                Case TrueFalseErrorType.False
                    Return False

            End Select
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function
#End Region

#Region "Sub Jobs"
    ''' <summary>
    ''' Builds a sub-job for each sub-assembly process of typJob. When the job's create-all-levels
    ''' flag is set, it recurses into each sub-job's own processes. lSortingPosition is ByRef, so
    ''' numbering continues across siblings and every nesting level.
    ''' </summary>
    Private Function GetSubJobs(typJob As cls_MFG_Job, iLevel As Long, typConnection As clsConnectionVars, Optional ByRef lSortingPosition As Long = 0, Optional bUseOffsetDays As Boolean = False,
                                Optional ByVal typJobProcesses() As cls_MFG_BOMProcess = Nothing) As List(Of cls_MFG_Job)
        Dim lstSubJobs As New List(Of cls_MFG_Job)
        Try
            Dim lOffsetDays As Integer = 0
            Dim lOffsetIsStartDate As Integer = 0
            Dim lRoutingID As Long = 0
            Dim lSubJobs As New List(Of cls_MFG_Job)
            Dim typNewJob As New cls_MFG_Job
            Dim typRouting As New cls_MFG_RoutingDetail
            Dim typWorkCentre As New cls_MFG_WorkCentre
            Dim lHoursDay As Decimal = 0
            Dim lstProcesses As New List(Of cls_MFG_BOMProcess)
            ' When the job has no processes of its own but has a BOM, the BOM's processes replace
            ' whatever array was passed in.
            If IsNothing(typJob.Processes) OrElse typJob.Processes.Count < 1 Then
                If typJob.BOMID > 0 Then
                    typJobProcesses = clsBOMProcess.GetBOMProcesses(typJob.BOMID, _typConnection)
                End If
            End If
            ' With no processes there is nothing to expand, and an empty list is returned.
            If IsNothing(typJobProcesses) OrElse typJobProcesses.Count < 1 Then Return lstSubJobs
            For i As Integer = 0 To typJobProcesses.Count - 1
                ' Only processes that point to another BOM and are flagged DebitAssemblyOnly Yes
                ' become sub-jobs, so the check on the next line always passes.
                If typJobProcesses(i).OtherBOMID < 1 Or Not typJobProcesses(i).DebitAssemblyOnly = DBConnector.YesNoType.Yes Then Continue For
                If typJobProcesses(i).DebitAssemblyOnly = YesNoType.Yes Then
                    lRoutingID = clsRoutingDetail.GetProductDefaultRoutingID(_typConnection, typJobProcesses(i).ProductID, 0)
                    If lRoutingID = 0 Then
                        ' If the product has no default routing, one is created for it. If that
                        ' also fails, a message naming the product code is shown and the process
                        ' is skipped.
                        lRoutingID = addDefaultRouting(typJobProcesses(i).ProductID, 0, typJob.WarehouseID)
                        If lRoutingID <= 0 Then
                            Dim strProductCode As String = ""
                            strProductCode = clsProduct.GetProduct(typConnection, typJobProcesses(i).ProductID, False, True).Code
                            _chlHandler.MLMsg_Handler("clsMFGJob_10", vbCritical, New String() {strProductCode})
                            Continue For
                        End If
                    End If
                    ' Extracts this sub-assembly's own process lines from the parent array, with
                    ' the sub-assembly itself as the top-level line.
                    lstProcesses = GetSubJobProcesses(typJobProcesses, i, typConnection)

                    If lstProcesses.Count = 0 Then
                        typRouting = clsRoutingDetail.GetMFG_RoutingDetail(_typConnection, lRoutingID, False, False)
                    Else
                        ' With extracted processes, the routing is loaded with the True flag and
                        ' its operation lines are appended one at a time. Its BOM header then gets
                        ' the extracted lines as its process list.
                        typRouting = clsRoutingDetail.GetMFG_RoutingDetail(_typConnection, lRoutingID, True, False)
                        Dim dtOperations As DataView = clsRoutingOperation.GetRoutingOperationLines(typRouting.ID, typConnection, True)

                        For iCount As Integer = 0 To dtOperations.Count - 1
                            ' The array grows by one element on each pass, so OperationLines must
                            ' already be a non-null array when the loop starts.
                            ReDim Preserve typRouting.OperationLines(typRouting.OperationLines.Length)
                            typRouting.OperationLines(typRouting.OperationLines.Length - 1) = clsRoutingOperation.Populate_MFG_RoutingOperation(dtOperations, typConnection, iCount)
                        Next iCount
                        typRouting.BOMDetails = clsBOM.GetBOMHeader(typRouting.BOMID, typConnection)
                        typRouting.BOMDetails.Processes = lstProcesses.ToArray
                    End If
                    ' A routing that did not resolve to a positive ID produces no sub-job, only
                    ' the same product-code message.
                    If typRouting.ID > 0 Then
                        typNewJob = New cls_MFG_Job
                        With typNewJob
                            .JobNumber = " "
                            .RunNumber = 0
                            ' The level is the parent level plus the process's depth within the
                            ' parent BOM.
                            ._iLevel = iLevel + typJobProcesses(i).Level

                            .ProductID = typJobProcesses(i).ProductID
                            .BOMID = typJobProcesses(i).OtherBOMID
                            .StatusID = typJob.StatusID
                            .Drawing = typRouting.BOMDetails.Drawing
                            .Notes = typRouting.Notes
                            .WarehouseID = typRouting.WarehouseID
                            .FGWarehouseID = typRouting.FGWarehouseID
                            If .RoutingID < 1 Then .RoutingID = lRoutingID
                            ' The routing's warehouses are used unless it has none (0), in which
                            ' case the parent job's warehouses are used.
                            If .WarehouseID = 0 Then
                                .WarehouseID = typJob.WarehouseID
                                .FGWarehouseID = typJob.FGWarehouseID
                            End If
                            ' A top-level process with zero quantity is treated as 1. This writes
                            ' back into the shared process array.
                            If typJobProcesses(i).Quantity = 0 And typJobProcesses(i).TopLevel = 1 Then
                                typJobProcesses(i).Quantity = 1
                            End If
                            ' For example, 3 per assembly on a parent job of 10 gives a sub-job
                            ' quantity of 30, and the whole quantity starts outstanding.
                            .Quantity = typJobProcesses(i).Quantity * typJob.Quantity
                            .DateEntered = typJob.DateEntered
                            .JobDate = typJob.JobDate
                            .SpecialJobFlag = typJob.SpecialJobFlag
                            .OutstandingQuantity = .Quantity
                            .WorkCentreID = typJobProcesses(i).WorkCentreID
                            .UseParentWorkCentre = YesNoType.Yes
                            ' The work centre comes from the process first, then the routing, then
                            ' the parent job. UseParentWorkCentre is No only when it came from the
                            ' routing.
                            If .WorkCentreID <= 0 Then
                                .WorkCentreID = typRouting.WorkCentreID
                                .UseParentWorkCentre = YesNoType.No
                            End If
                            If .WorkCentreID <= 0 Then
                                .WorkCentreID = typJob.WorkCentreID
                                .UseParentWorkCentre = YesNoType.Yes
                            End If
                            .ScheduledStartDate = _dStartDate0
                            .ScheduledFinishDate = _dEndDate0
                            .DateRequired = typJob.DateRequired
                            .IsRunReleased = typJob.IsRunReleased
                            lOffsetDays = 0
                            ' Offset scheduling applies only when requested and a work centre was
                            ' found. The work centre is fetched here and reused by the next block.
                            If bUseOffsetDays And .WorkCentreID > 0 Then
                                typWorkCentre = clsWorkCentre.GetMFG_WorkCentre(.WorkCentreID, _typConnection)
                                lOffsetDays = typWorkCentre.OffsetDays
                                lOffsetIsStartDate = typWorkCentre.OffsetIsStartDate
                            End If
                            If bUseOffsetDays And .WorkCentreID > 0 Then
                                lHoursDay = typWorkCentre.HoursDay
                                ' Hours per day default to 8 when the work centre has none.
                                If lHoursDay <= 0 Then lHoursDay = 8
                                If lOffsetIsStartDate = 1 Then
                                    ' The offset is counted in operating days from the parent's
                                    ' start date when OffsetIsStartDate is 1, and from the
                                    ' parent's finish date otherwise.
                                    .ScheduledFinishDate = fncAddOperatingDays(.WarehouseID, .WorkCentreID, typJob.ScheduledStartDate, lOffsetDays, lHoursDay)
                                Else
                                    .ScheduledFinishDate = fncAddOperatingDays(.WarehouseID, .WorkCentreID, typJob.ScheduledFinishDate, lOffsetDays, lHoursDay)
                                End If
                                ' Start, finish and required dates all collapse onto the
                                ' calculated finish date.
                                .ScheduledStartDate = .ScheduledFinishDate
                                .DateRequired = .ScheduledFinishDate
                            End If
                            ' The routing's warehouses are applied again here when the routing has
                            ' one; otherwise the parent-job warehouse fallback above is kept.
                            If typRouting.WarehouseID <> 0 Then
                                .WarehouseID = typRouting.WarehouseID
                                .FGWarehouseID = typRouting.FGWarehouseID
                            End If

                            ' Budgets are calculated on the routing and copied to the job, and the
                            ' actual figures start at zero.
                            typRouting = CalculateBudgets(typRouting, typConnection)

                            .BudgetHours = typRouting.BudgetHours
                            .BudgetAmount = typRouting.BudgetAmount
                            .ActualHours = 0
                            .ActualAmount = 0
                            .ActualHoursEntered = 0
                            .DebitMaterial = typJob.DebitMaterial
                            .CreditFinishedGoods = typJob.CreditFinishedGoods
                            .LastUserID = typJob.LastUserID
                            .EnteredByID = typJob.EnteredByID
                            .SalesOrderLineID = typJob.SalesOrderLineID
                            .DateCompleted = typJob.DateCompleted
                            .RoutingDetails = typRouting
                            .BOMDetails = typRouting.BOMDetails
                            .Processes = typRouting.BOMDetails.Processes
                            ' Each process gets the next value of the shared counter. For example,
                            ' with the counter at 4, three processes get 5, 6 and 7 and leave it
                            ' at 7 for the next job.
                            If Not IsNothing(.Processes) Then
                                For iCount = 0 To .Processes.Count - 1
                                    lSortingPosition = lSortingPosition + 1
                                    .Processes(iCount).SortingPosition = lSortingPosition
                                Next iCount
                            End If
                            .OperationLines = PopulateSubJobOperationLines(typRouting.OperationLines, .Quantity)
                            ' Line collections that are still Nothing become empty arrays, so
                            ' later code can loop over them without null checks.
                            If IsNothing(.VarianceLines) Then ReDim .VarianceLines(-1)
                            If IsNothing(.CompletionLines) Then ReDim .CompletionLines(-1)
                            If IsNothing(.ScrapLines) Then ReDim .ScrapLines(-1)
                            If IsNothing(.ExternalMovementLines) Then ReDim .ExternalMovementLines(-1)
                            ' Sub-job creation passes down only when the parent has both flags
                            ' set.
                            ._CreateAllLevels = typJob._CreateAllLevels
                            ._CreateSubJob = typJob._CreateSubJob AndAlso ._CreateAllLevels
                            If ._CreateAllLevels Then
                                ' The recursion passes the new job's processes. Because the new
                                ' job's Processes is already set, the BOM is not reloaded at the
                                ' next level.
                                ._SubJobs = GetSubJobs(typNewJob, ._iLevel, typConnection, lSortingPosition, bUseOffsetDays, typNewJob.Processes)
                            End If
                        End With
                        lSubJobs.Add(typNewJob)
                    Else
                        Dim strCode As String = ""
                        strCode = clsProduct.GetProduct(typConnection, typJobProcesses(i).ProductID, False, True).Code
                        _chlHandler.MLMsg_Handler("clsMFGJob_10", vbCritical, New String() {strCode})
                    End If
                End If

            Next i
            ' On success the list built in the loop is returned. After an exception the empty list
            ' created at the top is returned instead.
            Return lSubJobs
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstSubJobs
    End Function

    ''' <summary>
    ''' Returns the slice of a process array that belongs to the sub-assembly at iStartPos,
    ''' re-rooted as its own BOM. On any exception it returns an empty list, and the caller then
    ''' loads the routing without processes.
    ''' </summary>
    Private Function GetSubJobProcesses(typJobProcesses() As cls_MFG_BOMProcess, iStartPos As Integer, typConnection As clsConnectionVars) As List(Of cls_MFG_BOMProcess)
        Dim lstNewProcesses As New List(Of cls_MFG_BOMProcess)
        Try
            Dim lstOtherBOMID As New List(Of Long)
            Dim typProcess As cls_MFG_BOMProcess
            ' The start line is cloned, so changing it leaves the caller's array untouched.
            Dim typNewProcess As cls_MFG_BOMProcess = typJobProcesses(iStartPos).Clone
            typNewProcess.TopLevel = 1
            ' The root takes the sub-BOM node ID, because the following lines name that ID as
            ' their parent.
            typNewProcess.ID = typNewProcess._OtherBOMNodeID
            typNewProcess.OtherBOMID = 0
            typNewProcess.IsAddedProduct = 0
            typNewProcess.DebitAssemblyOnly = YesNoType.No
            typNewProcess._ParentDebitAssemblyOnly = False
            typNewProcess._ParentMultiplier = 0
            typNewProcess._IsAddedBOM = YesNoType.No
            typNewProcess.Level = 0
            typNewProcess.OtherBOMName = ""
            typNewProcess.WorkCentreID = 0
            lstNewProcesses.Add(typNewProcess)
            ' Holds every node ID whose children still belong to this sub-assembly.
            lstOtherBOMID.Add(typNewProcess.ID)

            ' The scan stops at the first line whose parent is not a known node. Only a contiguous
            ' run of lines after the start is ever considered.
            For i = iStartPos + 1 To typJobProcesses.Length - 1
                If Not lstOtherBOMID.Contains(typJobProcesses(i).ParentID) Then Exit For
                typProcess = typJobProcesses(i).Clone
                ' A nested sub-assembly adds its node ID, so the scan carries on through its lines
                ' instead of stopping.
                If typProcess.OtherBOMID > 0 Then
                    lstOtherBOMID.Add(typProcess._OtherBOMNodeID)
                End If
                ' Only direct children of the root are kept. Their level moves up by one to sit
                ' under the new root, and their SOHQuantity is set to their BOM quantity.
                If typProcess.ParentID = typNewProcess.ID Then
                    typProcess.Level -= 1
                    typProcess._IsAddedBOM = YesNoType.No
                    typProcess._ParentMultiplier = 0
                    typProcess._ParentDebitAssemblyOnly = False
                    typProcess.IsAddedProduct = 0
                    typProcess.SOHQuantity = typProcess.Quantity
                    lstNewProcesses.Add(typProcess)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Clearing the list makes a failure return an empty list rather than a partial one.
            lstNewProcesses.Clear()
        End Try
        Return lstNewProcesses
    End Function
#End Region
End Class
