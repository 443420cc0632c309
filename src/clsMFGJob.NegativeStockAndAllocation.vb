' Finds and corrects negative process quantities across a job tree, cancels or deletes jobs with
' their children, and works out what a completion of a manufacturing job allocates and consumes.
' PopulateDtsVarAllocate produces the variance allocation dataset that PopulatePartsUsed passes on
' to GetPartsNeeded. PopulatePartsUsed then turns each needed quantity into parts-used lines drawn
' from picked stock, and falls back to AddExtraUsed when no picked stock covers the need. The
' methods share the connection objects and the cls_MFG_Job passed in, whose variance lines,
' completion lines and parts-used list they change in place. Most methods catch exceptions and
' pass them to _chlHandler.Err_Handler rather than rethrowing, so callers see a default return
' value instead of an error.
Imports ICS_Enums
Imports ManageParameters
Imports DBStructure.ManageParametersAccess
Imports DevExpress.XtraCharts
Imports DevExpress.XtraExport.Implementation
Imports Newtonsoft
Imports System.Reflection

Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails

#Region "Private Variables"


#End Region


    ''' <summary>
    ''' Returns 0 when nothing needs attention, when the job is skipped, when a fix run completes,
    ''' or on error. Otherwise it returns the ID of a product whose total is negative. With both
    ''' flags False it only checks. With bReport it asks the user, fixes the first negative product
    ''' and returns its ID. With bFix alone it fixes every negative product.
    ''' </summary>
    Public Function MFGJobNegativeStock(lJobID As Long, bFix As Boolean, bReport As Boolean) As Long
        Dim decQtyDeduct As Decimal
        Dim IDSQL As DataRow
        Dim ID As DataRow
        Dim drID As DataRow
        Dim typBlankJob As New cls_MFG_Job
        Dim lProductID As Long
        Dim lJobProcessID As Long
        Dim decSOHQtyDeduct As Decimal
        Dim decJobProcessQty As Decimal
        Dim decQtyNeeded As Decimal
        Dim lAddedBOM As Integer
        Dim decProcessSOHQty As Decimal
        Dim strProductList As String = " "
        Dim strSQL As String = ""
        Dim typMFGJOB As New cls_MFG_Job
        Dim dtsProb As DataSet
        Dim dtsNeg As DataSet
        ' Both status IDs are looked up from the MFG_JOB_STATUS parameters on every call, although
        ' they are used only by the bFix guard below.
        Dim lWorkInProgressStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 5, CType(4, ManageParameters.ReturnTypes), False)
        Dim lUnknownStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", -1, CType(4, ManageParameters.ReturnTypes), False)
        Dim typMFGProcess As New cls_MFG_BOMProcess

        Try
            typMFGJOB = GetMFG_Job(lJobID, False, True)

            ' In fix mode, a job in either of these two statuses is left unchanged, and 0 is
            ' returned before any query runs.
            If bFix AndAlso (typMFGJOB.StatusID = lWorkInProgressStatusID Or typMFGJOB.StatusID = lUnknownStatusID) Then
                MFGJobNegativeStock = 0
                Exit Function
            End If

            ' TopMostJobID is applied after ParentJobID, so it wins when both are set. The queries
            ' below filter on topmostJobID, which makes them cover the whole job tree rather than
            ' the single job passed in.
            If typMFGJOB.ParentJobID > 0 Then
                lJobID = typMFGJOB.ParentJobID
            End If
            If typMFGJOB.TopMostJobID > 0 Then
                lJobID = typMFGJOB.TopMostJobID
            End If

            '  find product with negative qty
            strSQL = "SELECT * FROM "
            ' The inner query totals Quantity and SOHQuantity per product over every job under the
            ' topmost job. The outer WHERE then keeps only products whose total is below zero.
            strSQL &= " ( select MAX(JBI.ProductID) as ProductID, SUM(JBI.Quantity) as Quantity, SUM(JBI.SOHQuantity) as SOHQuantity   "
            strSQL &= " , MAX(PRD.Code) as ProductCode , MAX(PRD.LongDescription) as ProductDescription "
            strSQL &= " from MFG_JobProcess JBI "
            strSQL &= " Join MFG_Job JOB on JOB.ID = JBI.JobID "
            strSQL &= " Join Product PRD on PRD.ID = JBI.ProductID "
            strSQL &= " WHERE JOB.topmostJobID = " & lJobID
            ' Process lines already applied to a sub job are left out, both here and in the
            ' per-process query below.
            strSQL &= " AND JBI.AppliedToSubJobID = 0 "
            strSQL &= " GROUP BY JBI.ProductID  ) as JOBProductTotals WHERE Quantity < 0 "

            dtsNeg = _dbcConnector.GetDataSet(strSQL)

            ' Any result other than a definite False from DatasetIsEmpty, including an error, is
            ' treated as "no negative products".
            If _dbcConnector.DatasetIsEmpty(dtsNeg) <> DBConnector.TrueFalseErrorType.False Then
                MFGJobNegativeStock = 0
                Exit Function
            End If

            ' The first negative row is what check-only mode returns, and it is also the value
            ' returned if the user declines the fix.
            lProductID = dtsNeg.Tables(0).Rows(0).Item("ProductID")

            If bReport = False And bFix = False Then
                MFGJobNegativeStock = lProductID
                Exit Function
            End If

            strProductList = ""

            If bReport Then

                ' show message
                For Each ID In dtsNeg.Tables(0).Rows
                    strProductList &= "[" & ID("ProductCode") & "] "
                    strProductList &= ID("ProductDescription") & " "
                    strProductList &= ID("Quantity") & ","
                Next

                ' The message shows every negative product as "[code] description qty,". Answering
                ' No returns without changing anything. Answering Yes turns the call into a fix
                ' run.
                If _chlHandler.MLMsg_Handler("frmMFgJob_56", MsgBoxStyle.Question + MsgBoxStyle.YesNo, strProductList) = MsgBoxResult.No Then
                    MFGJobNegativeStock = lProductID
                    Exit Function
                End If
                bFix = True
            End If
            ' loop through each product with negative qty.....fixing
            For Each IDSQL In dtsNeg.Tables(0).Rows

                ' decQtyNeeded starts as the product's negative total. Negative process lines are
                ' then raised one at a time until that total has been absorbed.
                lProductID = IDSQL("ProductID")
                decQtyNeeded = IDSQL("Quantity")

                ' find all processes for product with negative and do multiple updates with positive qty
                strSQL = "SELECT JBI.*, JOB.Quantity AS ParentMultiplier, isNUll(JOBP.DebitAssemblyOnly, 0) as ParentDebitAssemblyOnly "
                strSQL &= " from MFG_JobProcess JBI "
                strSQL &= " Join MFG_Job JOB on JOB.ID = JBI.JobID "
                strSQL &= " LEFT Join MFG_JobProcess JOBP on JOBP.ID = JBI.ParentID "
                strSQL &= " WHERE JOB.topmostJobID = " & lJobID
                strSQL &= " AND JBI.ProductID = " & lProductID
                strSQL &= " AND JBI.Quantity < 0 "
                strSQL &= " AND JBI.AppliedToSubJobID = 0 "

                dtsProb = _dbcConnector.GetDataSet(strSQL)
                For Each drID In dtsProb.Tables(0).Rows
                    ' If finish First look all ok, work out adjustment from neg qty to zero
                    If decQtyNeeded >= 0 Then Exit For
                    lJobProcessID = drID("ID")
                    decJobProcessQty = drID("Quantity")
                    decProcessSOHQty = drID("ParentMultiplier")
                    lAddedBOM = drID("ParentDebitAssemblyOnly")

                    ' Lines whose parent process is flagged debit-assembly-only (value 1) are
                    ' never adjusted, and they do not reduce decQtyNeeded.
                    If lAddedBOM <> 1 Then

                        ' If need is -3 and the line is -5, the line becomes -5 - (-3) = -2 and
                        ' need becomes 0, so the product total reaches zero. If need is -5 and the
                        ' line is -3, the line is set to 0 and need becomes -5 - (-3) = -2, which
                        ' carries on to the next line.
                        If decQtyNeeded >= decJobProcessQty Then
                            decQtyDeduct = decJobProcessQty - decQtyNeeded
                            decQtyNeeded = 0
                        Else
                            decQtyNeeded = decQtyNeeded - decJobProcessQty
                            decQtyDeduct = 0
                        End If
                        ' SOHQuantity is recalculated from the new quantity. With a job multiplier
                        ' of 4 and a new quantity of -2, SOHQuantity becomes -8. Without a
                        ' positive multiplier it equals the quantity.
                        If decProcessSOHQty > 0 And lAddedBOM = 0 Then   ' if parent multiplier > 0 and not debit assembly only then apply the multiplier
                            decSOHQtyDeduct = decProcessSOHQty * decQtyDeduct
                        Else
                            decSOHQtyDeduct = decQtyDeduct
                        End If
                        strSQL = "UPDATE MFG_JobProcess SET Quantity = " & decQtyDeduct.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", SOHQuantity = " & decSOHQtyDeduct.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        strSQL &= " WHERE ID = " & lJobProcessID
                        _dbcConnector.ExecSQL(strSQL)
                    End If
                Next


                ' In a reporting run only the first negative product is corrected before its ID is
                ' returned. Further products are left for a later call.
                If bReport Then
                    ' may want to exit after a reporting pass first
                    MFGJobNegativeStock = lProductID
                    Exit Function
                End If

            Next
            ' all clear
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after a full fix run, or after an exception has been handled, so both end with
        ' 0.
        MFGJobNegativeStock = 0

    End Function

    ''' <summary>
    ''' Returns the initial placeholder text when every job succeeds, otherwise "Could not cancel
    ''' Job: " with a job number. Each failure overwrites the previous one, so only the last failure
    ''' is reported. An exception returns its message instead.
    ''' </summary>
    Public Function MFGJobCancel(lJobID As Long, Optional bAndChildJobs As Boolean = True, Optional bRemove As Boolean = False) As String
        Dim IDSQL As DataRow
        Dim lThisJobID As Long = 0
        Dim bCancelled As Boolean
        Dim typMfgJob As New cls_MFG_Job
        Dim strProductList As String = " "
        Dim strSQL As String = ""

        Try

            ' Column 0 of each returned row is read as a job ID. When bAndChildJobs is False, only
            ' the row whose ID equals lJobID is processed.
            Dim dtsJobsToCancel As DataSet = GetAllChildJobs(lJobID, True, False)

            For Each IDSQL In dtsJobsToCancel.Tables(0).Rows
                lThisJobID = IDSQL.Item(0)
                If Not bAndChildJobs AndAlso lThisJobID <> lJobID Then Continue For

                bCancelled = CancelJob(lThisJobID, True)

                ' Removal runs only after a successful cancel. Dependent rows are deleted before
                ' the MFG_Job row itself.
                If bCancelled And bRemove Then
                    strSQL = "Delete from MFG_JobPartsUsed where JobID = " & lThisJobID
                    ' bCancelled is overwritten by each delete, so the failure check below
                    ' reflects only the last statement, the delete of the MFG_Job row.
                    bCancelled = _dbcConnector.ExecSQL(strSQL)

                    strSQL = "Delete from MFG_JobScrap where JobID = " & lThisJobID
                    bCancelled = _dbcConnector.ExecSQL(strSQL)

                    strSQL = "Delete from MFG_JobVariance where JobID = " & lThisJobID
                    bCancelled = _dbcConnector.ExecSQL(strSQL)

                    strSQL = "Delete from MFG_PickJob where JobID = " & lThisJobID
                    bCancelled = _dbcConnector.ExecSQL(strSQL)

                    strSQL = "Delete from MFG_JobOperation where JobID = " & lThisJobID
                    bCancelled = _dbcConnector.ExecSQL(strSQL)

                    strSQL = "Delete from MFG_JobProcess where JobID = " & lThisJobID
                    bCancelled = _dbcConnector.ExecSQL(strSQL)

                    strSQL = "Delete from MFG_Job where ID = " & lThisJobID
                    bCancelled = _dbcConnector.ExecSQL(strSQL)

                End If

                If Not bCancelled Then
                    typMfgJob = GetMFG_Job(lThisJobID, False, True)
                    strProductList = "Could not cancel Job: " & typMfgJob.JobNumber
                End If
            Next

        Catch ex As Exception
            MFGJobCancel = ex.Message
            Exit Function
        End Try

        MFGJobCancel = strProductList

    End Function

    ''' <summary>
    ''' Builds one allocation row for each type 1 or type 2 variance line that is not yet fully
    ''' allocated. It then adds each row's ThisAllocation to the matching line's AmountAllocated on
    ''' the job passed in, so calling it twice for the same completion allocates twice.
    ''' </summary>
    Public Function PopulateDtsVarAllocate(typMFGJob As cls_MFG_Job, decThisCompleted As Decimal, decTotalCompleted As Decimal) As DataSet

        Dim dtsVarAllocate As New DataSet
        Dim clsVarAllocate As New clsMFGJobVariance(_typConnection)

        dtsVarAllocate = clsVarAllocate.InitAllocationDataset

        Try
            Dim dtrVarAllocate As DataRow
            Dim lindex As Integer
            Dim lIndex2 As Integer
            Dim dtvWorkDV As New DataView
            Dim decWorkQtyFrac As Decimal
            Dim decOrigQtyFrac As Decimal

            ' A zero completion quantity returns the empty allocation table, and the job's
            ' variance lines are left untouched.
            If decThisCompleted = 0 Then
                Return dtsVarAllocate
            End If

            With typMFGJob
                ' A missing array is replaced with an empty one, so the Length test below cannot
                ' fail on Nothing.
                If .VarianceLines Is Nothing Then
                    ReDim .VarianceLines(-1)
                End If

                If .VarianceLines.Length = 0 Then
                    Return dtsVarAllocate
                Else
                    For lindex = 0 To .VarianceLines.Length - 1
                        With .VarianceLines(lindex)
                            Select Case .VariationType

                                Case 1, 2


                                    ' Lines whose AmountAllocated already equals Quantity are
                                    ' skipped, as are variation types other than 1 and 2.
                                    If .AmountAllocated <> .Quantity Then
                                        dtrVarAllocate = dtsVarAllocate.Tables(0).NewRow
                                        dtrVarAllocate.Item("ID") = .ID
                                        dtrVarAllocate.Item("ProductID") = .ProductID
                                        dtrVarAllocate.Item("NewProductID") = .NewProductID
                                        dtrVarAllocate.Item("AmountAllocated") = .AmountAllocated
                                        dtrVarAllocate.Item("Outstanding") = .Quantity - .AmountAllocated
                                        dtrVarAllocate.Item("Quantity") = .Quantity
                                        dtrVarAllocate.Item("UOMID") = ._UOMID
                                        dtrVarAllocate.Item("NewUOMID") = ._NewUOMID
                                        dtrVarAllocate.Item("NonInventoryItem") = ._NonInventoryItem
                                        dtrVarAllocate.Item("NewNonInventoryItem") = ._NewNonInventoryItem
                                        ' When this completion brings the total up to the job
                                        ' quantity, all outstanding variance is allocated.
                                        If decTotalCompleted = typMFGJob.Quantity Then
                                            dtrVarAllocate.Item("ThisAllocation") = .Quantity - .AmountAllocated
                                        Else

                                            ' A type 2 line with a positive quantity is allocated
                                            ' in full, even on a partial completion.
                                            If .VariationType = 2 And .Quantity > 0 Then
                                                dtrVarAllocate.Item("ThisAllocation") = .Quantity - .AmountAllocated
                                            Else
                                                dtvWorkDV = GetBOMParts(typMFGJob, decThisCompleted) ' the standard parts for the quantity completed now
                                                dtvWorkDV.RowFilter = "ProductID = " & .ProductID
                                                If dtvWorkDV.Count > 0 Then
                                                    ' The variance is allocated pro rata only when its
                                                    ' per-unit rate matches the standard BOM rate. For
                                                    ' example, a job of 10 with a variance of 20 gives 2
                                                    ' per unit. Completing 4 with BOM parts of 8 also
                                                    ' gives 2 per unit, so ThisAllocation = 2 * 4 = 8.
                                                    ' If the rates differ, or the product is not in the
                                                    ' BOM parts, ThisAllocation stays unset.
                                                    decWorkQtyFrac = dtvWorkDV.Item(0).Item("Quantity") / decThisCompleted
                                                    decOrigQtyFrac = .Quantity / typMFGJob.Quantity
                                                    If decWorkQtyFrac = decOrigQtyFrac Then
                                                        dtrVarAllocate.Item("ThisAllocation") = decWorkQtyFrac * decThisCompleted
                                                    End If
                                                End If
                                            End If
                                            ' Product codes and descriptions are filled only on
                                            ' this partial-completion branch, not when the job is
                                            ' being completed in full.
                                            dtrVarAllocate.Item("ProductCode") = ._ProductCode
                                            dtrVarAllocate.Item("ProductDesc") = ._ProductDesc
                                            dtrVarAllocate.Item("NewProductCode") = ._NewProductCode
                                            dtrVarAllocate.Item("NewProductDesc") = ._NewProductDesc
                                        End If
                                        dtsVarAllocate.Tables(0).Rows.Add(dtrVarAllocate)

                                    End If

                            End Select
                        End With
                    Next
                End If

                If dtsVarAllocate.Tables(0).Rows.Count = 0 Then
                    Return dtsVarAllocate
                Else
                    For lindex = 0 To dtsVarAllocate.Tables(0).Rows.Count - 1
                        With dtsVarAllocate.Tables(0).Rows(lindex)

                            ' Rows whose ThisAllocation is unset or zero leave the job's variance
                            ' lines unchanged.
                            If Val(.Item("ThisAllocation").ToString) <> 0 Then
                                For lIndex2 = 0 To typMFGJob.VarianceLines.Length - 1
                                    ' Rows are matched back to variance lines by ID, and only the
                                    ' first matching line is updated.
                                    If typMFGJob.VarianceLines(lIndex2).ID = .Item("ID") Then
                                        typMFGJob.VarianceLines(lIndex2).AmountAllocated += .Item("ThisAllocation")
                                        Exit For
                                    End If
                                Next
                            End If
                        End With
                    Next

                End If
            End With

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsVarAllocate

    End Function

    ''' <summary>
    ''' Fills the job's operation, variance, external movement, completion and scrap lines in that
    ''' order. An exception in one populator skips all the ones after it.
    ''' </summary>
    Public Sub GetMFGJob_AdditionalDetails(typMFGJob As cls_MFG_Job)

        Try
            Dim clsMFGVar As New clsMFGJobVariance(_typConnection)
            Dim clsMFGComp As New clsMFGJobCompleteLine(_typConnection)
            Dim clsMFGOper As New clsMFGJobOperation(_typConnection)
            Dim clsMFGExt As New clsMFGJobExtMovement(_typConnection)
            Dim clsMFGScrap As New clsMFGJobScrap(_typConnection)

            clsMFGOper.PopulateOperationalLines(typMFGJob)
            clsMFGVar.PopulateVarianceLines(typMFGJob)
            clsMFGExt.PopulateExtMovementLines(typMFGJob)
            clsMFGComp.PopulateCompleteLines(typMFGJob)
            clsMFGScrap.PopulateJobScrapLines(typMFGJob)


        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one completion line for whatever quantity remains on the job. For example, a job of 100
    ''' with 60 completed gives a line of 40. Returns True even when nothing remains and no line is
    ''' added.
    ''' </summary>
    Public Function CreateACompletionLine(typMfgJob As cls_MFG_Job) As Boolean

        Try
            Dim typCompLine As New cls_MFG_JobCompleteLine
            Dim lCount As Integer

            With typCompLine
                .ID = 0
                .JobID = typMfgJob.ID
                .BinLocationID = 0
                .Comment = "Completed "
                .CompleteDate = typMfgJob.DateCompleted
                .EmployeeID = 0
                .EnteredDate = Format(typMfgJob.DateCompleted, "yyyy/MM/dd")
                .UserID = typMfgJob.LastUserID
                ' The finished-goods warehouse is used when one is set. Otherwise the job's own
                ' warehouse is used.
                If typMfgJob.FGWarehouseID > 0 Then
                    .WarehouseID = typMfgJob.FGWarehouseID
                Else
                    .WarehouseID = typMfgJob.WarehouseID
                End If

                .Quantity = typMfgJob.Quantity - typMfgJob.CompletedQuantity

            End With

            If typCompLine.Quantity > 0 Then
                ' The array grows by one slot, and the new line goes into the last index. If
                ' CompletionLines is Nothing, Length throws and the method returns False.
                lCount = typMfgJob.CompletionLines.Length
                ReDim Preserve typMfgJob.CompletionLines(lCount)
                typMfgJob.CompletionLines(lCount) = typCompLine
            End If


            Return True

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Rebuilds job.CompletionPartsUsed for this completion. The needed quantity per product comes
    ''' from GetPartsNeeded, and each need is drawn from picked stock that still has quantity left.
    ''' A need that picked stock cannot cover becomes a single extra-used line. Returns False only
    ''' when an exception is handled.
    ''' </summary>
    Public Function PopulatePartsUsed(decThisCompleted As Decimal, typMFGJob As cls_MFG_Job, dtsVarAllocate As DataSet, typConnection As clsConnectionVars) As Boolean

        Try
            Dim lIndex As Integer
            Dim dtvPartsUsed As DataView
            Dim dctPartsNeeded As New Dictionary(Of Long, cls_MFG_JobPartsUsed) '< <Product id> ,<cls_MFG_JobPartsUsed>>
            Dim lProductID As Long
            Dim decQtytoUse As Decimal
            Dim lIndex2 As Integer
            Dim dctUsedLine As cls_MFG_JobPartsUsed
            Dim lNegativeProductList As New System.Collections.Generic.List(Of Long)
            Dim decTotalAvail As Decimal
            Dim lWorkCentreID As Long = 0
            Dim strSQL As String = ""
            Dim dtsPartsUsed As DataSet
            Dim clsPartUsedAccess As New clsMFGJobPartsUsed(_typConnection)
            Dim clsDefaultValue As clsDefaultValueVar = Nothing

            strSQL = "SELECT  MFG_JobPartsUsed.ID"
            strSQL &= ", MFG_JobPartsUsed.JobID  "
            strSQL &= ", MFG_JobPartsUsed.ProductID "
            strSQL &= ", MFG_JobPartsUsed.UOMID "
            strSQL &= ", MFG_JobPartsUsed.SerialBatch "
            strSQL &= ", MFG_JobPartsUsed.GradeID "
            strSQL &= ", MFG_JobPartsUsed.UseByDate "
            strSQL &= ", MFG_JobPartsUsed.MfgDate "
            strSQL &= ", MFG_JobPartsUsed.PickedQty  "
            strSQL &= ", MFG_JobPartsUsed.UsedQty "
            strSQL &= ",  Product.Code "
            strSQL &= " , Product.NonInventoryItem "
            strSQL &= " FROM "
            strSQL &= " MFG_JobPartsUsed "
            strSQL &= " LEFT JOIN Product ON Product.ID = MFG_JobPartsUsed.ProductID"
            strSQL &= " WHERE MFG_JobPartsUsed.JobID =" & typMFGJob.ID
            dtsPartsUsed = _dbcConnector.GetDataSet(strSQL)

            dtvPartsUsed = New DataView(dtsPartsUsed.Tables(0))

            If dtvPartsUsed Is Nothing Then
                Return False
            End If
            ' The list is cleared before rebuilding, so the lines always reflect this call only.
            typMFGJob.CompletionPartsUsed.Clear()
            lWorkCentreID = typMFGJob.WorkCentreID

            dctPartsNeeded = GetPartsNeeded(typMFGJob, dtsVarAllocate, decThisCompleted, lWorkCentreID)


            GetProdUsedDataset()
            For lIndex = 0 To dctPartsNeeded.Count - 1
                ' Keys are reached by position, so each product in the dictionary is visited
                ' exactly once.
                lProductID = dctPartsNeeded.Keys.ElementAtOrDefault(lIndex)
                decQtytoUse = dctPartsNeeded.Item(lProductID).UsedQty
                ' The filter keeps picked rows with quantity left to use: positive picks not yet
                ' fully used, and negative picks that are still above their used quantity.
                dtvPartsUsed.RowFilter = "ProductID = " & lProductID & " AND ((PickedQty > UsedQty AND PickedQty > 0) OR (PickedQty < 0 AND PickedQty > UsedQty))"
                decTotalAvail = GetTotalQtyAvail(dtvPartsUsed)

                ' A negative need is recorded only when the MFG_JOB default ALLOW_NEG_DOWNGRADE is
                ' Yes. Otherwise no line is produced for that product. The defaults object is
                ' created at most once per call.
                If decQtytoUse < 0 Then
                    If clsDefaultValue Is Nothing Then
                        clsDefaultValue = New clsDefaultValueVar(_typConnection, "MFG_JOB")
                    End If

                    If clsDefaultValue.GetValue_DefaultValue("ALLOW_NEG_DOWNGRADE") = clsYesNoVar.Yes(typConnection) Then
                        lNegativeProductList.Add(lProductID)
                        AddExtraUsed(typMFGJob, dtvPartsUsed, lProductID, decQtytoUse, dctPartsNeeded.Item(lProductID)._ReasonID)
                    End If

                Else
                    If decQtytoUse > 0 Then
                        ' With no picked rows, or with a need larger than the total available, the
                        ' whole need goes on one extra-used line, and the picked rows are not
                        ' consumed.
                        If dtvPartsUsed.Count = 0 Then
                            lNegativeProductList.Add(lProductID)
                            AddExtraUsed(typMFGJob, dtvPartsUsed, lProductID, decQtytoUse, dctPartsNeeded.Item(lProductID)._ReasonID)
                            Continue For
                        ElseIf decQtytoUse > decTotalAvail Then
                            lNegativeProductList.Add(lProductID)
                            AddExtraUsed(typMFGJob, dtvPartsUsed, lProductID, decQtytoUse, dctPartsNeeded.Item(lProductID)._ReasonID)
                            Continue For
                        End If
                    End If

                    ' This branch is also reached when the need is exactly zero, and then every
                    ' matching picked row gets a line with UsedQty 0.
                    For lIndex2 = 0 To dtvPartsUsed.Count - 1

                        dctUsedLine = clsPartUsedAccess.Populate_MFG_JobPartsUsed(dtvPartsUsed, lIndex2)
                        'negative used qty if we have picked more
                        If dctUsedLine.PickedQty >= 0 Then
                            ' Each positive pick supplies the smaller of its remaining stock and
                            ' the remaining need. For example, a need of 10 against rows with 6
                            ' and 8 left gives 6 from the first row and 4 from the second.
                            If dctUsedLine.PickedQty - dctUsedLine.UsedQty >= decQtytoUse Then
                                dctUsedLine.UsedQty = decQtytoUse
                            Else
                                dctUsedLine.UsedQty = dctUsedLine.PickedQty - dctUsedLine.UsedQty
                            End If
                        Else
                            ' A negative pick always contributes its full PickedQty - UsedQty,
                            ' whatever the remaining need.
                            dctUsedLine.UsedQty = dctUsedLine.PickedQty - dctUsedLine.UsedQty
                        End If
                        dctUsedLine._NonInventoryItem = dctPartsNeeded.Item(lProductID)._NonInventoryItem
                        dctUsedLine._ReasonID = dctPartsNeeded.Item(lProductID)._ReasonID

                        ' The new line carries only the quantity used by this completion.
                        ' PickedQty is zeroed so that the pick is not counted again.
                        dctUsedLine.PickedQty = 0
                        typMFGJob.CompletionPartsUsed.Add(dctUsedLine)
                        decQtytoUse = decQtytoUse - dctUsedLine.UsedQty


                    Next
                End If

            Next
            Dim lNegProdlength As Integer = lNegativeProductList.Count
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Sums Quantity * ParentMultiplier over added-BOM processes for this product whose parent is
    ''' debit-assembly-only. decQty is expected to be negative and is compared as a shortfall: with
    ''' decQty -10, a sum of 12 returns True and a sum of 0 returns False. A sum of 4 returns False
    ''' and rewrites decQty to -4.
    ''' </summary>
    Public Function IsProductQtyUsedInSubJobs(lProductID As Long, ByRef decQty As Decimal, _
                                              typMFGJob As cls_MFG_Job, typConnection As clsConnectionVars) As Boolean
        Dim typProcess As cls_MFG_BOMProcess
        Dim decSubUsedQty As Decimal
        Try

            'get qty picked for this product in SubUSed
            For Each typProcess In typMFGJob.Processes
                If typProcess.ProductID = lProductID And typProcess._IsAddedBOM = DBConnector.YesNoType.Yes And typProcess._ParentDebitAssemblyOnly = True Then
                    decSubUsedQty = decSubUsedQty + (typProcess.Quantity * typProcess._ParentMultiplier)
                End If
            Next
            If decSubUsedQty >= (decQty * -1) Then
                Return True
            ElseIf decSubUsedQty = 0 Then
                Return False
            Else
                decQty = decSubUsedQty * -1
            End If

        Catch ex As Exception
            ' Errors are reported through the connection's handler, not the class one, and the
            ' method then returns False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    Private Sub AddExtraUsed(typMFGJob As cls_MFG_Job, dtvPartsUsed As DataView, lProductID As Long, decQtyNeeded As Decimal, lReasonID As Long)

        Try
            Dim clsMFGPU As New clsMFGJobPartsUsed(_typConnection)
            Dim dctPartUsed As New cls_MFG_JobPartsUsed()

            ' When picked rows exist, batch, grade and dates are copied from the first one.
            ' Its existing used quantity is replaced by the quantity needed for this
            ' completion.
            If dtvPartsUsed.Count > 0 Then
                dctPartUsed = clsMFGPU.Populate_MFG_JobPartsUsed(dtvPartsUsed, 0)
            Else
                ' Without a picked row to copy from, the line is built from the job, the product
                ' and the product's SOH unit of measure.
                dctPartUsed.JobID = typMFGJob.ID
                dctPartUsed.ProductID = lProductID
                dctPartUsed.UOMID = clsProdAltUOM.GetProductSOH_UOMID(_typConnection, lProductID)
            End If

            ' The line carries no picked quantity, only the used quantity passed in, which can be
            ' negative for a downgrade.
            dctPartUsed.PickedQty = 0
            dctPartUsed.UsedQty = decQtyNeeded
            dctPartUsed._ReasonID = lReasonID

            typMFGJob.CompletionPartsUsed.Add(dctPartUsed)

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' Returns a new empty dataset with two tables. Table 0, "Table", holds one total per product.
    ''' Table 1, "Batches", holds one row per batch or grade with its available and used quantities.
    ''' SetDefault is applied to both tables before the dataset is returned.
    ''' </summary>
    Public Function GetProdUsedDataset() As DataSet

        Dim dtsProdUsed As New DataSet
        Dim dtProdUsed As DataTable
        Dim dtPartsNeeded As DataTable
        Try
            dtsProdUsed.Tables.Add(New DataTable("Table"))
            dtProdUsed = dtsProdUsed.Tables(0)
            dtProdUsed.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dtProdUsed.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            dtProdUsed.Columns.Add(New DataColumn("ProductDesc", GetType(String)))
            dtProdUsed.Columns.Add(New DataColumn("UOMCode", GetType(String)))
            dtProdUsed.Columns.Add(New DataColumn("QtyNeeded", GetType(Decimal)))
            dtProdUsed.Columns.Add(New DataColumn("UsedQty", GetType(Decimal)))
            dtProdUsed.Columns.Add(New DataColumn("WorkCentreID", GetType(Long)))
            dtsProdUsed.Tables.Add(New DataTable("Batches"))
            dtPartsNeeded = dtsProdUsed.Tables(1)
            dtPartsNeeded.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dtPartsNeeded.Columns.Add(New DataColumn("UOMID", GetType(Long)))
            dtPartsNeeded.Columns.Add(New DataColumn("UOMCode", GetType(String)))
            dtPartsNeeded.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            dtPartsNeeded.Columns.Add(New DataColumn("ProductDesc", GetType(String)))
            dtPartsNeeded.Columns.Add(New DataColumn("SerialBatch", GetType(String)))
            dtPartsNeeded.Columns.Add(New DataColumn("GradeID", GetType(Long)))
            dtPartsNeeded.Columns.Add(New DataColumn("GradeCode", GetType(String)))
            dtPartsNeeded.Columns.Add(New DataColumn("QtyAvail", GetType(Decimal)))
            dtPartsNeeded.Columns.Add(New DataColumn("UsedQty", GetType(Decimal)))
            dtPartsNeeded.Columns.Add(New DataColumn("UseByDate", GetType(Date)))
            dtPartsNeeded.Columns.Add(New DataColumn("MfgDate", GetType(Date)))
            dtPartsNeeded.Columns.Add(New DataColumn("ReasonID", GetType(Long)))
            dtPartsNeeded.Columns.Add(New DataColumn("WorkCentreID", GetType(Long)))
            gcmlFunction.SetDefault(dtsProdUsed, "")
            gcmlFunction.SetDefault(dtsProdUsed, "Batches")

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsProdUsed

    End Function
End Class
