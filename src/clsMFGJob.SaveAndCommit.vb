' Saves a manufacturing job by deleting and reinserting its child rows and adjusting warehouse
' on-order and committed quantities. SaveJobData drives the sequence: it rolls back old
' commitments, calls CommitStock for the new status, then rewrites processes, operations, parts
' used, completion lines, scrap and external movements in that order, finishing with variances.
' Each reinsertion gets a new identity, and hashtables carry old IDs to new ones so later rows can
' point at the fresh records. SaveReplaceProduct copies a process and its direct children into a
' sub job, and opens its own transaction only when the caller has none. SaveJobData never begins
' or commits a transaction itself; any failed step makes it return False at once.
Imports System.Reflection

Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails


    ''' <summary>
    ''' Every step returns False on its first failure, so later tables are left untouched.
    ''' CommitStock reads the in-memory Processes list, so it can run before the process rows are
    ''' reinserted.
    ''' </summary>
    Private Function SaveJobData(ByVal typJob As cls_MFG_Job, ByVal bAllowNegativeStock As Boolean, ByVal dtsVarAllocate As DataSet, ByVal dtvParts As DataView, ByVal dtvCompleteJob As DataView, ByVal bIsComplete As Boolean, ByVal bUpdateCommittedStock As Boolean) As Boolean
        Dim bOK As Boolean = True
        Try
            Dim sSQL As String = ""
            Dim lUpdateID As Long
            Dim typCurrProcess As New cls_MFG_BOMProcess
            ' Maps each process's old ID (or its _OtherBOMNodeID) to its new identity. Child
            ' ParentIDs and operation BOMNodeIDs are rewritten through this map.
            Dim htOldPartyIDToNewPartyID As New Hashtable
            ' Maps each operation line's old ID to its newly inserted identity. External movement
            ' lines use it to find their new OperationID.
            Dim htOldPartyDetailToNewPartyDetail As New Hashtable
            Dim i As Integer
            Dim lJobID As Long = typJob.ID
            Dim eNewStatus As ICS_Enums.MFG_JOB_STATUS
            Dim eOldStatus As ICS_Enums.MFG_JOB_STATUS
            Dim bIsForecast As Boolean
            Dim bWasForecast As Boolean

            Dim clsVariance As New clsMFGJobVariance(_typConnection)
            Dim clsProcess As New clsMFGJobProcess(_typConnection)
            Dim clsComplete As New clsMFGJobCompleteLine(_typConnection)
            Dim clsOperation As New clsMFGJobOperation(_typConnection)
            Dim clsPartsUsed As New clsMFGJobPartsUsed(_typConnection)
            Dim clsScrap As New clsMFGJobScrap(_typConnection)
            Dim clsExtMVMT As New clsMFGJobExtMovement(_typConnection)

            'rollback old commitments first - before deleting the BOM
            If typJob.Processes Is Nothing Then
                ' An empty array lets the process loop below run zero times instead of failing on
                ' Nothing.
                typJob.Processes = {}
            End If

            ' Both the current and previous status IDs are turned into the job status enum through
            ' the parameter table's NumField1. Comparing the two decides whether old commitments
            ' are reversed and new ones added.
            eNewStatus = clsParamVar.GetEnum(_typConnection, "MFG_JOB_STATUS", typJob.StatusID, ManageParameters.ReturnTypes.NumField1, False)
            eOldStatus = clsParamVar.GetEnum(_typConnection, "MFG_JOB_STATUS", typJob._PreviousStatusID, ManageParameters.ReturnTypes.NumField1, False)

            If eNewStatus = ICS_Enums.MFG_JOB_STATUS.Forecast Then bIsForecast = True
            If eOldStatus = ICS_Enums.MFG_JOB_STATUS.Forecast Then bWasForecast = True

            'Rollback Commitments
            If bUpdateCommittedStock = True Then
                'Cancel, Complete and Forecast Change
                If eOldStatus = ICS_Enums.MFG_JOB_STATUS.CLOSED OrElse eOldStatus = ICS_Enums.MFG_JOB_STATUS.STARTED OrElse eOldStatus = ICS_Enums.MFG_JOB_STATUS.Issued OrElse eOldStatus = ICS_Enums.MFG_JOB_STATUS.Forecast Then
                    ' The rollback SQL is assigned here, and the process delete is appended to it.
                    ' Both therefore run in one ExecTransaction call. When no rollback applies,
                    ' sSQL is still empty and only the delete runs.
                    sSQL = GetSQL_RollbackCommitments(typJob, bWasForecast)
                End If
            End If


            ' All process rows for the job are removed and reinserted below. Every process
            ' therefore gets a new ID on each save.
            sSQL = sSQL & "DELETE FROM MFG_JobProcess WHERE JobID = " & typJob.ID
            bOK = _dbcConnector.ExecTransaction(sSQL)

            If bOK = False Then
                Return False
            End If

            'Commit Stock
            If bUpdateCommittedStock = True Then
                'Complete, In Process, Released and Forecast
                If eNewStatus = ICS_Enums.MFG_JOB_STATUS.CLOSED OrElse eNewStatus = ICS_Enums.MFG_JOB_STATUS.STARTED OrElse eNewStatus = ICS_Enums.MFG_JOB_STATUS.Issued OrElse eNewStatus = ICS_Enums.MFG_JOB_STATUS.Forecast Then
                    ' Old commitments are reversed before new ones are added, so the net effect
                    ' replaces the job's previous commitment rather than stacking on it.
                    bOK = CommitStock(typJob, bIsForecast)

                    If bOK = False Then
                        Return False
                    End If
                End If
            End If

            ' A parent must come before its children in Processes, because a child's ParentID is
            ' looked up in a map filled by earlier passes. For example, old parent 10 inserted as
            ' 57 turns a child's ParentID of 10 into 57. An unmapped parent makes the Hashtable
            ' give Nothing, and CLng turns that into 0.
            For i = 0 To typJob.Processes.Length - 1
                typCurrProcess = CType(typJob.Processes(i), cls_MFG_BOMProcess)

                typCurrProcess.BOMID = lJobID

                'we have to swap out the link to the product in case the product changed
                If typCurrProcess.ParentID > 0 Then
                    typCurrProcess.ParentID = CLng(htOldPartyIDToNewPartyID(typCurrProcess.ParentID))
                End If

                sSQL = clsProcess.GetSQL_Insert_MFG_JobProcess(typCurrProcess)
                bOK = _dbcConnector.ExecTransaction(sSQL)

                If bOK = False Then
                    Return False
                End If

                ' bOK is already known to be True at this point, so only the null identity decides
                ' this branch.
                If bOK And IsDBNull(_dbcConnector.Identity) Then
                    _chlHandler.LogError(MethodBase.GetCurrentMethod().Name, "***sql Insert MFGJobProcess OK, but NULL ID returned***")
                    Return False
                Else
                    lUpdateID = _dbcConnector.Identity

                    ' When _OtherBOMNodeID is set, that field is the map key and gets the new
                    ' identity, while ID keeps its old value. Otherwise ID itself is remapped.
                    If typCurrProcess._OtherBOMNodeID > 0 Then
                        htOldPartyIDToNewPartyID.Item(typCurrProcess._OtherBOMNodeID) = lUpdateID
                        typCurrProcess._OtherBOMNodeID = lUpdateID
                    Else
                        htOldPartyIDToNewPartyID.Item(typCurrProcess.ID) = lUpdateID
                        typCurrProcess.ID = lUpdateID
                    End If

                    ' Negative-quantity processes on a job that is not being completed have their
                    ' product replacement updated, but only in Scheduled or Forecast status. The
                    ' call's result is not checked.
                    If typCurrProcess.Quantity < 0 And bIsComplete = False Then
                        If eNewStatus = ICS_Enums.MFG_JOB_STATUS.Scheduled Or eNewStatus = ICS_Enums.MFG_JOB_STATUS.Forecast Then
                            clsProcess.UpdateMFG_JobReplaceProductID(typCurrProcess)
                        End If
                    End If
                End If
            Next

            sSQL = "DELETE FROM MFG_JobOperation WHERE JobID = " & typJob.ID
            bOK = _dbcConnector.ExecTransaction(sSQL)

            If bOK = False Then
                Return False
            End If

            ' Each operation is reattached to the job and to its new process. A BOMNodeID whose
            ' process was not reinserted maps to 0.
            For i = 0 To typJob.OperationLines.Length - 1

                typJob.OperationLines(i).JobID = typJob.ID

                'we have to swap out the link to the product in case the product changed
                If typJob.OperationLines(i).BOMNodeID > 0 Then
                    typJob.OperationLines(i).BOMNodeID = CLng(htOldPartyIDToNewPartyID(typJob.OperationLines(i).BOMNodeID))
                End If

                sSQL = clsOperation.GetSQL_Insert_MFG_JobOperation(typJob.OperationLines(i))

                ' For operations that are not offsite, external movements keyed to the operation's
                ' old ID are deleted in the same batch as the insert.
                If typJob.OperationLines(i)._Offsite = DBConnector.YesNoType.No Then
                    sSQL = sSQL & vbNewLine & " DELETE FROM MFG_JobExtMovement "
                    sSQL = sSQL & " WHERE OperationID = " & typJob.OperationLines(i).ID
                End If

                bOK = _dbcConnector.ExecTransaction(sSQL)

                If bOK = False Then
                    Return False
                End If

                If bOK And IsDBNull(_dbcConnector.Identity) Then
                    _chlHandler.LogError(MethodBase.GetCurrentMethod().Name, "***sql Insert MFGJobExtMovement OK, but NULL ID returned***")
                    Return False
                Else
                    lUpdateID = _dbcConnector.Identity
                    ' The old operation ID is keyed to its new identity here, for the external
                    ' movement loop further down.
                    htOldPartyDetailToNewPartyDetail.Item(typJob.OperationLines(i).ID) = lUpdateID
                End If

            Next

            bOK = clsPartsUsed.SaveJobPartsUsed(typJob, bIsComplete, bAllowNegativeStock, _typConnection)
            ' Exit Try skips every later step and falls through to Return bOK, which is False
            ' here.
            If bOK = False Then Exit Try

            sSQL = "DELETE FROM MFG_JobCompleteLine WHERE JobID = " & typJob.ID
            bOK = _dbcConnector.ExecTransaction(sSQL)
            If bOK = False Then Return False

            ' Completion lines are reinserted and stock levels updated only in these four
            ' statuses. In any other status the completion lines just deleted stay gone, and
            ' UpdateStockLevels is not called.
            Select Case eNewStatus
                Case ICS_Enums.MFG_JOB_STATUS.STARTED, ICS_Enums.MFG_JOB_STATUS.CLOSED, ICS_Enums.MFG_JOB_STATUS.Issued, ICS_Enums.MFG_JOB_STATUS.Forecast
                    If bOK = False Then Return False

                    If typJob.CompletionLines Is Nothing Then
                        typJob.CompletionLines = {}
                    End If

                    For i = 0 To typJob.CompletionLines.Length - 1

                        typJob.CompletionLines(i).JobID = typJob.ID

                        sSQL = clsComplete.GetSQL_Insert_MFG_JobCompleteLine(typJob.CompletionLines(i))
                        bOK = _dbcConnector.ExecTransaction(sSQL)

                        If bOK = False Then
                            Return False
                        End If

                        If bOK And IsDBNull(_dbcConnector.Identity) Then
                            _chlHandler.LogError(MethodBase.GetCurrentMethod().Name, "***sql Insert MFGJobCompleteLine OK, but NULL ID returned***")
                            Return False
                        Else
                            ' The new identity goes into _NewID, and the line's ID keeps its
                            ' previous value.
                            typJob.CompletionLines(i)._NewID = _dbcConnector.Identity
                        End If

                    Next

                    'Add the Stock Levels and Committed Levels
                    bOK = UpdateStockLevels(typJob, bAllowNegativeStock, dtsVarAllocate, dtvParts, dtvCompleteJob, bIsComplete)
                    ' UpdateStockLevels runs only after every completion line has been inserted
                    ' and given its _NewID.
                    If bOK = False Then Return False
            End Select

            'Delete the Scrap Lines
            sSQL = "DELETE FROM MFG_JobScrap WHERE JobID = " & typJob.ID
            ' Scrap lines are deleted and reinserted as they are; no identities are read back for
            ' them.
            bOK = _dbcConnector.ExecTransaction(sSQL)

            If bOK = False Then
                Return False
            End If

            If typJob.ScrapLines Is Nothing Then
                typJob.ScrapLines = {}
            End If

            For i = 0 To typJob.ScrapLines.Length - 1

                typJob.ScrapLines(i).JobID = typJob.ID

                sSQL = clsScrap.GetSQL_Insert_MFG_JobScrap(typJob.ScrapLines(i))
                bOK = _dbcConnector.ExecTransaction(sSQL)

                If bOK = False Then
                    Return False
                End If
            Next

            ' An empty array lets the movement loop run zero times instead of failing on Nothing.
            If typJob.ExternalMovementLines Is Nothing Then typJob.ExternalMovementLines = {}
            For i = 0 To typJob.ExternalMovementLines.Length - 1
                typJob.ExternalMovementLines(i).JobID = typJob.ID

                ' The movement is repointed at its operation's new identity. An operation not
                ' saved in this call maps to 0, and such rows are cleared by the delete that
                ' follows. A positive ID updates the existing row, and anything else inserts a new
                ' one.
                lUpdateID = CLng(htOldPartyDetailToNewPartyDetail(typJob.ExternalMovementLines(i).OperationID))
                typJob.ExternalMovementLines(i).OperationID = lUpdateID

                If typJob.ExternalMovementLines(i).ID > 0 Then
                    sSQL = clsExtMVMT.GetSQL_Update_MFG_JobExtMovement(typJob.ExternalMovementLines(i))
                Else
                    sSQL = clsExtMVMT.GetSQL_Insert_MFG_JobExtMovement(typJob.ExternalMovementLines(i))
                End If

                bOK = _dbcConnector.ExecTransaction(sSQL)
                If bOK = False Then Return False
            Next

            'Delete off all external movement lines for the job operation lines that are not internal
            'there can be out of sync data in these tables from previous job update functions that have
            'been fixed - so they must be cleaned off once and for all from here
            sSQL = "DELETE FROM MFG_JobExtMovement WHERE JobID = " & lJobID & " AND OperationID NOT IN("
            ' Removes every external movement whose OperationID is not one of the job's current
            ' operations, including those remapped to 0 above.
            sSQL = sSQL & "SELECT ID FROM MFG_JobOperation WHERE JobID = " & lJobID & ") "
            bOK = _dbcConnector.ExecTransaction(sSQL)

            If bOK = False Then
                Return False
            End If

            ' Variances are saved last, and their result becomes the method's return value.
            bOK = clsVariance.SaveVariances(typJob)

        Catch ex As Exception
            _chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Returns True without reading its parameters or touching the database.
    ''' </summary>
    Public Function MatchReplacements(ByVal lJobID As Long, ByVal bWithinTxn As Boolean) As Boolean

        Dim bOK As Boolean = True

        Return bOK

    End Function

    ''' <summary>
    ''' Returns True only when both dictionaries have the same number of keys and every job quantity
    ''' is at least the matching product quantity. For example, job {5:3, 7:2} against {5:2, 7:2}
    ''' gives True, while job {5:1, 7:2} gives False. Two empty dictionaries give True. A job key
    ''' missing from dicProducts throws; the error is logged and the result is False.
    ''' </summary>
    Private Function DoesJobContainAllComponents(ByVal dicJobProducts As Dictionary(Of Long, Decimal), ByVal dicProducts As Dictionary(Of Long, Decimal)) As Boolean
        Dim bOK As Boolean = False
        Try
            If dicJobProducts.Count = dicProducts.Count Then
                bOK = True
                For Each lKEy As Long In dicJobProducts.Keys
                    If dicJobProducts(lKEy) < dicProducts(lKEy) Then
                        bOK = False
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            bOK = False
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Copies process lParentIDFrom and its direct children into the sub job, placing them under
    ''' the sub job's root process after its highest sorting position. It then marks the source rows
    ''' as applied to that sub job. A transaction is opened and committed here only when bWithinTxn
    ''' is False.
    ''' </summary>
    Private Function SaveReplaceProduct(ByVal lParentIDFrom As Long, ByVal lSubJobIDTo As Long, ByVal bWithinTxn As Boolean) As Boolean

        Dim bOK As Boolean = False
        Dim bTxnStarted As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim clsProcess As New clsMFGJobProcess(_typConnection)

            'get the max sorting order
            sSQL = "SELECT MAX(SortingPosition) AS SortingPosition FROM MFG_JOBProcess WHERE JobID = " & lSubJobIDTo
            Dim dtsState As DataSet = _dbcConnector.GetDataSet(sSQL)
            Dim lMaxSortingPosition As Long
            Dim lParentID_To As Long

            Dim eState As DBConnector.TrueFalseErrorType = _dbcConnector.DatasetIsEmpty(dtsState)
            If eState = DBConnector.TrueFalseErrorType.Error Then
                _chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException(), vbCritical)
                ' These early exits return False before any transaction has been started, so
                ' nothing needs rolling back.
                GoTo ExitPoint
            ElseIf eState = DBConnector.TrueFalseErrorType.True Then
                GoTo ExitPoint
            Else
                ' Copied rows are numbered upward from this maximum, so they sort after everything
                ' already in the sub job.
                lMaxSortingPosition = CLng(dtsState.Tables(0).Rows(0).Item("SortingPosition"))
            End If

            'get the first parent process - for the sub job - and here we should NOT allow a new assembly - meaning update of ParentID to 0 - to take place
            'further - for now one cannot allow the replacement of any assembly in the sub job - it can only go for a product and only at the root
            sSQL = "SELECT ID FROM MFG_JOBProcess WHERE ParentID = 0 AND TopLevel = 1 AND JobID = " & lSubJobIDTo
            dtsState = _dbcConnector.GetDataSet(sSQL)

            eState = _dbcConnector.DatasetIsEmpty(dtsState)
            If eState = DBConnector.TrueFalseErrorType.Error Then
                _chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException(), vbCritical)
                GoTo ExitPoint
            ElseIf eState = DBConnector.TrueFalseErrorType.True Then
                GoTo ExitPoint
            Else
                lParentID_To = CLng(dtsState.Tables(0).Rows(0).Item("ID"))
            End If

            'the problem: we will not know anyway the Jobid of the sub job - since even if the iCAS job is there
            'possibly there is no MFG_JOB record yet for it and there lies the catch
            'as such, we have to determine how we get from Production (JobProcess, change to uniquely JobPartyID with a JobID field)
            'there, the sub job will be matched against a JobPartyID and only via that JobPartyID the corresponding born Job ID shall be returned

            If bWithinTxn = False Then
                ' bTxnStarted records that this method owns the transaction, so the Catch block
                ' knows to roll it back.
                If _dbcConnector.BeginTransaction = False Then
                    _chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException(), vbCritical)
                    GoTo ExitPoint
                End If
                bTxnStarted = True
            End If

            ' Selects the source process and its direct children. When a child sorts before the
            ' source row, it is inserted with the sub job's root as parent. Rows after the source
            ' row get the copied source row as parent, because lParentID_To is replaced once that
            ' row is inserted.
            sSQL = "SELECT ID FROM MFG_JOBProcess "
            sSQL = sSQL & " WHERE (ParentID = " & lParentIDFrom & " OR ID = " & lParentIDFrom & ")"
            sSQL = sSQL & " Order by SortingPosition, ID"
            Dim dtsProcesses As DataSet = _dbcConnector.GetDataSet(sSQL)

            If _dbcConnector.DatasetIsEmpty(dtsProcesses) = DBConnector.TrueFalseErrorType.False Then
                For Each drProcs As DataRow In dtsProcesses.Tables(0).Rows
                    Dim lProcessID As Long = CLng(drProcs.Item("ID"))
                    Dim pcs As cls_MFG_BOMProcess = clsProcess.GetMFG_JobProcess(lProcessID)

                    pcs.BOMID = lSubJobIDTo
                    pcs.ParentID = lParentID_To
                    ' With a current maximum of 12, three copied rows get positions 13, 14 and 15.
                    lMaxSortingPosition = lMaxSortingPosition + 1
                    pcs.SortingPosition = lMaxSortingPosition
                    ' The copied source row is level 1 and its children level 2. All copies are
                    ' flagged as added products.
                    pcs.Level = 1
                    If lProcessID <> lParentIDFrom Then pcs.Level = 2
                    pcs.IsAddedProduct = 1

                    sSQL = clsProcess.GetSQL_Insert_MFG_JobProcess(pcs)

                    bOK = _dbcConnector.ExecTransaction(sSQL)

                    If bOK = False Then
                        Exit For
                    ElseIf lProcessID = lParentIDFrom Then
                        If bOK And IsDBNull(_dbcConnector.Identity) Then
                            _chlHandler.LogError(MethodBase.GetCurrentMethod().Name, "***sql Insert MFGJobProcess OK, but NULL ID returned***")
                            bOK = False
                            Exit For
                        End If
                        If bOK Then lParentID_To = _dbcConnector.Identity
                    End If

                Next
            End If

            ' bOK starts as False and is set only inside the loop. If no source rows are found,
            ' the update is skipped and the method returns False, rolling back any transaction it
            ' opened.
            If bOK Then
                'set the link to the sub - or new job - so the system will know that this has to be added in future - applied to sub job
                sSQL = "Update MFG_JobProcess SET AppliedToSubJobID = " & lSubJobIDTo
                'on that found - regardless of whether same of not - we have to ensure that the used quantity - for planning purposes - comes off zero
                'to ensure that future use in planning will result in the quantity NOT being reserved on an installed product that is NOT used since
                'all the planning logic now relies on the SOHQty field
                sSQL = sSQL & ", SOHQuantity = 0 "
                ' Marks the source's children, and the source row itself only when OtherBOMID > 0.
                ' Zeroing SOHQuantity keeps planning from reserving stock for rows now handled by
                ' the sub job.
                sSQL = sSQL & " WHERE ParentID = " & lParentIDFrom
                'if the product is a completion line - which might replace the completion line of the parent job
                'we have to take that as well
                sSQL = sSQL & " OR (OtherBOMID > 0 AND ID = " & lParentIDFrom & ")"

                bOK = _dbcConnector.ExecTransaction(sSQL)
            End If

            If bWithinTxn = False Then
                ' Commit and rollback happen only when this method opened the transaction. On
                ' failure, a pending connector error is logged once and then cleared.
                If bOK Then bOK = _dbcConnector.CommitTransaction()

                If bOK = False Then
                    _dbcConnector.RollbackTransaction()
                    If _dbcConnector.GetErrorException IsNot Nothing Then
                        _chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException(), vbCritical)
                        _dbcConnector.ClearErrorException()
                    End If
                End If
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            bOK = False
            ' Rolls back only a transaction this method began. A caller's transaction is left for
            ' the caller to handle.
            If bTxnStarted Then _dbcConnector.RollbackTransaction()
        End Try
' Reached by the early GoTo exits and after the Try block; returns whatever bOK holds.
ExitPoint:
        Return bOK

    End Function

    ''' <summary>
    ''' Adds the job's outstanding quantity to finished-good on-order at the FG warehouse, and adds
    ''' material commitments at the job warehouse. Forecast jobs use the Fcst columns instead. Zero
    ''' outstanding quantity returns True with no changes.
    ''' </summary>
    Private Function CommitStock(ByVal typMFG_Job As cls_MFG_Job, ByVal bIsForecast As Boolean) As Boolean

        Dim bOK As Boolean = True

        Try
            Dim i As Integer
            Dim sSQL As String = ""
            Dim typVariance As cls_MFG_JobVariance
            Dim typProcess As cls_MFG_BOMProcess
            Dim dicCommitted As New Dictionary(Of Long, Decimal)
            Dim lProductID As Long
            Dim decCommitted As Decimal
            Dim prdWH As New cls_WMS_ProdWH
            Dim lProdWHID As Long

            If typMFG_Job.OutstandingQuantity = 0.0 Then
                Return True
            End If

            ' Processes(0) is treated as the finished good. The material loop starts at index 1
            ' for that reason.
            typProcess = typMFG_Job.Processes(0)

            'Commit the FG
            lProdWHID = clsProductWarehouse.GetProdWHID(_typConnection, typProcess.ProductID, typMFG_Job.FGWarehouseID, -1)
            ' A missing product-warehouse row is created with PrincipalID -1 and then looked up
            ' again. Any exception is swallowed, leaving lProdWHID at 0 so the check below reports
            ' it.
            Try
                If lProdWHID = 0 And typMFG_Job.FGWarehouseID > 0 And typMFG_Job.ProductID > 0 Then
                    prdWH.PrincipalID = -1
                    prdWH.WarehouseID = typMFG_Job.FGWarehouseID
                    prdWH.ProductID = typMFG_Job.ProductID
                    clsProductWarehouse.InsertWMS_ProdWH(_typConnection, prdWH, True, True, False)
                    lProdWHID = clsProductWarehouse.GetProdWHID(_typConnection, typProcess.ProductID, typMFG_Job.FGWarehouseID, 0)
                End If
            Catch ex As Exception
            End Try

            If lProdWHID = 0 Then
                ' Shows the clsMFGJob_2 message with the product code and returns False before any
                ' stock column is changed.
                _chlHandler.MLMsg_Handler("clsMFGJob_2", vbExclamation, New String() {typProcess._ProductCode})
                Return False
            End If

            sSQL = " UPDATE WMS_ProdWH "
            If bIsForecast = True Then
                ' Invariant culture keeps the decimal point as "." in the SQL text whatever the
                ' user's locale.
                sSQL = sSQL & "   SET FcstMFGOnOrderQty = FcstMFGOnOrderQty + " & typMFG_Job.OutstandingQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                sSQL = sSQL & "   SET MFGOnOrderQty = MFGOnOrderQty + " & typMFG_Job.OutstandingQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            sSQL = sSQL & " WHERE ID = " & lProdWHID
            bOK = _dbcConnector.ExecTransaction(sSQL)

            If bOK = False Then Return False

            'Commit the Materials
            For i = 1 To typMFG_Job.Processes.Length - 1
                typProcess = CType(typMFG_Job.Processes(i), cls_MFG_BOMProcess)

                ' Skips processes flagged as parent-debit-assembly-only or applied to a sub job.
                ' Each remaining process adds SOHQuantity × outstanding quantity to its product's
                ' total, summed across duplicates. For example, 2.5 × 4 adds 10.
                If typProcess._ParentDebitAssemblyOnly = False And typProcess.AppliedToSubJobID = 0 Then
                    If dicCommitted.ContainsKey(typProcess.ProductID) = False Then
                        dicCommitted.Add(typProcess.ProductID, 0)
                    End If
                    dicCommitted(typProcess.ProductID) = dicCommitted.Item(typProcess.ProductID) +
                                                         (typProcess.SOHQuantity * typMFG_Job.OutstandingQuantity)
                End If

            Next

            'Add items from the Variance Lines
            For i = 0 To typMFG_Job.VarianceLines.Length - 1
                typVariance = CType(typMFG_Job.VarianceLines(i), cls_MFG_JobVariance)

                ' Only the unallocated remainder (Quantity − AmountAllocated) counts, and a zero
                ' remainder is skipped. Type 1 moves the remainder from ProductID to NewProductID:
                ' quantity 5 with 2 allocated gives −3 and +3. Type 2 adds the remainder. Other
                ' types are ignored.
                If typVariance.Quantity - typVariance.AmountAllocated = 0 Then Continue For
                Select Case typVariance.VariationType
                    Case 1 'Replacement, Remove the Qty from the Original Product and Add it to the new product
                        If dicCommitted.ContainsKey(typVariance.ProductID) = False Then
                            dicCommitted.Add(typVariance.ProductID, 0)
                        End If
                        dicCommitted(typVariance.ProductID) = dicCommitted.Item(typVariance.ProductID) -
                                                              (typVariance.Quantity - typVariance.AmountAllocated)

                        If dicCommitted.ContainsKey(typVariance.NewProductID) = False Then
                            dicCommitted.Add(typVariance.NewProductID, 0)
                        End If
                        dicCommitted(typVariance.NewProductID) = dicCommitted(typVariance.NewProductID) +
                                                                 (typVariance.Quantity - typVariance.AmountAllocated)
                    Case 2 'Scrap, Add the Quantity to the commit
                        If dicCommitted.ContainsKey(typVariance.ProductID) = False Then
                            dicCommitted.Add(typVariance.ProductID, 0)
                        End If

                        dicCommitted(typVariance.ProductID) = dicCommitted.Item(typVariance.ProductID) +
                                                              (typVariance.Quantity - typVariance.AmountAllocated)
                End Select
            Next

            For Each lProductID In dicCommitted.Keys
                ' Materials are committed at the job's WarehouseID, not the FG warehouse. A
                ' missing row is created the same way as for the finished good.
                lProdWHID = clsProductWarehouse.GetProdWHID(_typConnection, lProductID, typMFG_Job.WarehouseID, -1)
                Try
                    If lProdWHID = 0 And typMFG_Job.WarehouseID > 0 And lProductID > 0 Then
                        prdWH.PrincipalID = -1
                        prdWH.WarehouseID = typMFG_Job.WarehouseID
                        prdWH.ProductID = lProductID
                        clsProductWarehouse.InsertWMS_ProdWH(_typConnection, prdWH, True, True, False)
                        lProdWHID = clsProductWarehouse.GetProdWHID(_typConnection, lProductID, typMFG_Job.WarehouseID, 0)
                    End If
                Catch ex As Exception
                End Try
                If lProdWHID = 0 Then
                    Dim prd As New clsProduct
                    Dim sProductCode As String = ""
                    Dim sProductDesc As String = ""

                    ' Fetches only the product code, to name the product in the error message
                    ' before returning False.
                    prd.GetDetails(lProductID, sProductCode, sProductDesc, "", "", AdvancedTextBox.eSearchField.ID, _typConnection.chlHandler)
                    _chlHandler.MLMsg_Handler("clsMFGJob_2", vbExclamation, New String() {sProductCode})
                    Return False
                End If

                decCommitted = dicCommitted(lProductID)
                'Committed Qty depends on Pick status
                If typMFG_Job._OutstandingPartsView IsNot Nothing Then
                    ' The RowFilter stays applied to the job's view after this method returns.
                    ' Only the first matching row is used.
                    typMFG_Job._OutstandingPartsView.RowFilter = "ProductID = " & lProductID
                    If typMFG_Job._OutstandingPartsView.Count > 0 Then
                        Dim drv As DataRowView
                        drv = typMFG_Job._OutstandingPartsView.Item(0)
                        If IsDBNull(drv("PickedQty")) = False Then
                            ' Stock already picked but not yet used is taken off the commitment,
                            ' floored at zero. For example, 10 committed, 6 picked and 2 used
                            ' gives 6.
                            decCommitted -= (drv("PickedQty") - drv("UsedQty"))
                            If decCommitted < 0 Then decCommitted = 0
                        End If
                        drv = Nothing
                    End If
                End If

                ' A net zero writes nothing, so a replacement whose minus and plus cancel leaves
                ' that product untouched. A negative net lowers the committed quantity.
                If decCommitted <> 0 Then
                    sSQL = " UPDATE WMS_ProdWH "
                    If bIsForecast = True Then
                        sSQL = sSQL & "   SET FcstMFGCommittedQty = FcstMFGCommittedQty + " & decCommitted.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        sSQL = sSQL & "   SET MFGCommittedQty = MFGCommittedQty + " & decCommitted.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    End If
                    sSQL = sSQL & " WHERE ID = " & lProdWHID

                    bOK = _dbcConnector.ExecTransaction(sSQL)
                    If bOK = False Then Return False
                End If

            Next

            ' Reached only when the FG update and every material update succeeded.
            Return True
        Catch ex As Exception
            _chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try

    End Function

End Class
