' Loads a batch card from a data row into a cls_FML_BatchCard and saves an edited card back,
' together with its dependent records, stock commitments, completion transactions and the status
' of its parent master batch. Populate_FML_BatchCard copies the columns and also keeps the loaded
' values in the _Old* and _Orig* fields. UpdateFML_BatchCard later compares the current values
' with those snapshots to decide on a new batch number, on rolling back commitments and on
' forecast handling. UpdateFML_BatchCard runs a chain of save steps inside one transaction on
' typConnection's connector, unless the caller already owns one, and retries itself on deadlock.
' UpdateMasterBatchStatus is called from that chain to keep the master batch status in step with
' this card.
Imports DBConnector
Imports CentralHandlerLibrary
Imports ICS_Security
Imports AdvancedSearch
Imports ICSGrid
Imports ICS_Enums
Imports DevExpress.Utils

Imports DevExpress.XtraScheduler.Internal.Implementations
Imports DevExpress.XtraScheduler
Imports ManageParameters
Imports System.ComponentModel
Imports StdGrid
Imports System.Drawing.Drawing2D
Imports Newtonsoft.Json
Imports DevExpress.XtraBars

Imports itextsharp.text.pdf
Imports itextsharp.text

Partial Public Class clsBatchCard
    Implements AdvancedTextBox.iGetDetails

    Shared _iNumDigitsRounding As Integer = -1
    Shared ReadOnly _lSwapBatchReasonID As Long
    Shared _sPackaging As String = "" 'Example A - Steel Drum, B - Plastic Tub, C - Drum or Plastic tub etc etc
    Private _bAbort As Boolean             'Amending to Global Flag

    Public Event BatchCardUpdated As BatchCardUpdatedEventHandler

    ''' <summary>
    ''' Reads row lRow of the first table, the first row by default. When the dataset is empty or
    ''' reports an error, the new card is returned with no fields set. Date columns are tested for
    ''' DBNull and keep their defaults when null. Other typed columns are assigned directly, so a
    ''' null in one of them throws; the exception is logged and the partly filled card is still
    ''' returned. A row index past the end fails the same way.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCard(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_BatchCard
        Dim typFML_BatchCard As New cls_FML_BatchCard
        Dim drTemp As DataRow

        Try
            With typConnection.dbcConnector
                ' DatasetIsEmpty is tri-state. The True (empty) result has no case here and just
                ' falls through to the return.
                Select Case .DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.Error
                        'Error handler
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, vbCritical)
                    Case TrueFalseErrorType.False
                        drTemp = dtsDataset.Tables(0).Rows(lRow)
                        'Primary
                        typFML_BatchCard.ID = drTemp("ID")
                        'Common
                        typFML_BatchCard.BatchNumber = drTemp("BatchNumber").ToString
                        typFML_BatchCard.FormulaID = drTemp("FormulaID")
                        typFML_BatchCard.ProcedureID = drTemp("ProcedureID")
                        typFML_BatchCard.FMWorkCentreID = drTemp("FMWorkCentreID")
                        If Not IsDBNull(drTemp.Item("EnteredDate")) Then typFML_BatchCard.EnteredDate = drTemp("EnteredDate")
                        typFML_BatchCard.EnteredByID = drTemp("EnteredByID")
                        If Not IsDBNull(drTemp.Item("ScheduledDate")) Then typFML_BatchCard.ScheduledDate = drTemp("ScheduledDate")
                        If Not IsDBNull(drTemp.Item("ScheduledEndDate")) Then typFML_BatchCard.ScheduledEndDate = drTemp("ScheduledEndDate")
                        typFML_BatchCard.Quantity = drTemp("Quantity")
                        typFML_BatchCard.UOMID = drTemp("UOMID")
                        ' ToString turns a DBNull text column into an empty string instead of
                        ' throwing.
                        typFML_BatchCard.Labelling = drTemp("Labelling").ToString
                        typFML_BatchCard.Packaging = drTemp("Packaging").ToString
                        typFML_BatchCard.Notes = drTemp("Notes").ToString
                        typFML_BatchCard.Active = drTemp("Active")
                        If Not IsDBNull(drTemp.Item("LastUpdated")) Then typFML_BatchCard.LastUpdated = drTemp("LastUpdated")
                        typFML_BatchCard.LastUserID = drTemp("LastUserID")
                        If Not IsDBNull(drTemp.Item("StartBatchTime")) Then typFML_BatchCard.StartBatchTime = drTemp("StartBatchTime")
                        If Not IsDBNull(drTemp.Item("FinishBatchTime")) Then typFML_BatchCard.FinishBatchTime = drTemp("FinishBatchTime")
                        typFML_BatchCard.Hours = drTemp("Hours")
                        typFML_BatchCard.OverheadHours = drTemp("OverheadHours")
                        typFML_BatchCard.PercYield = drTemp("PercYield")
                        typFML_BatchCard.ConformFlag = drTemp("ConformFlag")
                        typFML_BatchCard.QCSpecGravity = drTemp("QCSpecGravity")
                        If Not IsDBNull(drTemp.Item("QCDateTested")) Then typFML_BatchCard.QCDateTested = drTemp("QCDateTested")
                        typFML_BatchCard.StatusID = drTemp("StatusID")
                        typFML_BatchCard.PrintVersion = drTemp("PrintVersion")
                        typFML_BatchCard.CompletedPrintFlag = drTemp("CompletedPrintFlag")
                        If Not IsDBNull(drTemp.Item("CompletionDate")) Then typFML_BatchCard.CompletionDate = drTemp("CompletionDate")

                        typFML_BatchCard.TestedByID = drTemp("TestedByID")
                        typFML_BatchCard.ReviewedByID = drTemp("ReviewedByID")
                        If Not IsDBNull(drTemp.Item("IssuedDate")) Then typFML_BatchCard.IssuedDate = drTemp("IssuedDate")
                        typFML_BatchCard.WarehouseID = drTemp("WarehouseID")

                        typFML_BatchCard.MasterBatchID = drTemp("MasterBatchID")
                        typFML_BatchCard.QtyCompleted = drTemp("QtyCompleted")
                        typFML_BatchCard.ProductID = drTemp("ProductID")
                        typFML_BatchCard.TotalLabourCost = drTemp("TotalLabourCost")
                        typFML_BatchCard.TotalMaterialCost = drTemp("TotalMaterialCost")
                        typFML_BatchCard.TotalOverheadCost = drTemp("TotalOverheadCost")
                        typFML_BatchCard.TotalPackagingCost = drTemp("TotalPackagingCost")
                        typFML_BatchCard.FormulaQty = drTemp("FormulaQty")
                        typFML_BatchCard.ParentBatchCardID = drTemp("ParentBatchCardID")
                        typFML_BatchCard.TopMostBatchCardID = drTemp("TopMostBatchCardID")
                        typFML_BatchCard.ActivePickJobID = drTemp("ActivePickJobID")
                        typFML_BatchCard.PickedQty = drTemp("PickedQty")
                        typFML_BatchCard.TargetAmount = drTemp("TargetAmount")
                        typFML_BatchCard.TargetUOMID = drTemp("TargetUOMID")
                        typFML_BatchCard.MultipleProdFlag = drTemp("MultipleProdFlag")
                        If Not IsDBNull(drTemp.Item("EstDueDate")) Then typFML_BatchCard.EstDueDate = drTemp("EstDueDate")

                        ' The loaded scheduled date is kept so UpdateFML_BatchCard can compare its
                        ' month and year. If the column was null this stays at the type default,
                        ' so giving the card a date later will normally regenerate the batch
                        ' number.
                        If Not IsDBNull(drTemp.Item("ScheduledDate")) Then typFML_BatchCard._OldScheduledDate = drTemp("ScheduledDate")

                        ' These hold the quantities and unit of measure as loaded, so edits made
                        ' afterwards can be compared against them.
                        typFML_BatchCard._OldQtyCompleted = drTemp("QtyCompleted")
                        typFML_BatchCard._OldQuantity = drTemp("Quantity")
                        typFML_BatchCard._LastUOMID = drTemp("UOMID")

                        typFML_BatchCard._OrigBatchNumber = typFML_BatchCard.BatchNumber
                        ' _OrigStatusID drives UpdateFML_BatchCard. It decides whether old
                        ' commitments are rolled back and whether they were made as forecast
                        ' commitments.
                        typFML_BatchCard._OrigStatusID = typFML_BatchCard.StatusID

                        typFML_BatchCard._TopMostMasterBatchID = drTemp("TopMostMasterBatchID")
                        typFML_BatchCard._TopMostMasterBatchNotes = drTemp("TopMostMasterBatchNotes")
                        typFML_BatchCard._TopMostMasterBatchNumber = drTemp("TopMostMasterBatchNumber")
                        ' The warehouse as loaded is passed to RollbackCommitments, while
                        ' ReApplyCommittments uses the current WarehouseID. Moving a card to
                        ' another warehouse therefore removes commitments from the old one and
                        ' adds them to the new one.
                        typFML_BatchCard._OrigWarehouseID = typFML_BatchCard.WarehouseID
                End Select
            End With
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
        End Try
        Return typFML_BatchCard
    End Function


    ''' <summary>
    ''' Returns True only when every step succeeds and, if this call owns the transaction, the
    ''' commit succeeds too. When bWithinTxn is True the caller owns the transaction, so nothing is
    ''' begun, committed or rolled back here. iRetryNumber counts deadlock retries, and
    ''' bDoNoRevConsumIssue skips the reversal of consumable issues on completion.
    ''' </summary>
    Public Shared Function UpdateFML_BatchCard(ByVal typFML_BatchCard As cls_FML_BatchCard, ByVal lstUseFormUseWorkCentres As List(Of cls_FML_FMWorkCentre), ByVal typConnection As clsConnectionVars, Optional ByRef prgProgress As System.Windows.Forms.ProgressBar = Nothing, Optional ByRef lblProgress As System.Windows.Forms.Label = Nothing, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bDoNoRevConsumIssue As Boolean = False,
                                                    Optional ByVal iRetryNumber As Integer = 0) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String
            Dim sTopSQL As String
            Dim sReturnID As String
            Dim bOrigForecastFlag As Boolean
            Dim bCurrentForecastFlag As Boolean

            sSQL = ""
            sTopSQL = ""
            sReturnID = ""

            ' The original status counts as forecast when it is Forecast or ForecastProposed, as
            ' extended on the next lines, and the current status is tested the same way. The
            ' original flag goes to RollbackCommitments and the current one to
            ' ReApplyCommittments, so a card leaving forecast has its forecast commitments undone
            ' and normal ones applied.
            bOrigForecastFlag = typFML_BatchCard._OrigStatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection)

            bCurrentForecastFlag = (typFML_BatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection))
            bCurrentForecastFlag = (bCurrentForecastFlag OrElse (typFML_BatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnection)))
            If bOrigForecastFlag = False Then bOrigForecastFlag = _
                    typFML_BatchCard._OrigStatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnection)

            ' A failed BeginTransaction returns False before anything is written.
            If bWithinTxn = False AndAlso typConnection.dbcConnector.BeginTransaction = False Then
                Return False
            End If

            ' A card originally Completed skips the rollback and carries on with bReturn True. The
            ' same status test at the non-completion branch below then keeps it from reapplying
            ' commitments.
            If typFML_BatchCard._OrigStatusID <> clsBatchCardStatusVar.GetValue(eBatchCardStatus.Completed, typConnection) Then
                'ROLL BACK PREVIOUS TRANSACTION
                bReturn = RollbackCommitments(typFML_BatchCard.ID, typFML_BatchCard._OrigWarehouseID, bOrigForecastFlag, typConnection)
            Else
                bReturn = True
            End If

            If bReturn Then
                ' The month and year are compared, so moving the scheduled date to another
                ' period regenerates the batch number. A new number is generated in SQL
                ' into @BatchNumber and that variable name is passed to the update SQL.
                If typFML_BatchCard._OldScheduledDate.Month <> typFML_BatchCard.ScheduledDate.Month OrElse typFML_BatchCard._OldScheduledDate.Year <> typFML_BatchCard.ScheduledDate.Year Then
                    'REVIEW ISSUE #3835 MULTIPLE UOM
                    sTopSQL = "DECLARE @BatchNumber AS NVarchar(20) " & vbNewLine
                    sTopSQL &= " SET @BatchNumber = (" & GenerateBatchNumber(typFML_BatchCard, False, typConnection) & ") "
                    sReturnID = "@BatchNumber"
                End If

                ' When the period is unchanged, sTopSQL and sReturnID stay empty and only the
                ' update statement runs. Otherwise the DECLARE and the update go in one batch,
                ' which keeps @BatchNumber in scope for the update.
                sSQL = sTopSQL
                sSQL &= GetSQL_Update_FML_BatchCard(typFML_BatchCard, sReturnID, typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Each save step runs only if every earlier step returned True. The first failure
            ' skips the rest of the chain and, when this call owns the transaction, leads to the
            ' rollback below.
            If bReturn Then bReturn = clsBatchCardProduct.SaveBatchCardProducts(typFML_BatchCard, typConnection)
            If bReturn Then bReturn = clsBatchCardLine.SaveBatchCardLines(typFML_BatchCard, typConnection)
            If bReturn Then bReturn = clsBatchCardMaterial.SaveMaterials(typFML_BatchCard, typConnection)
            If bReturn Then bReturn = clsBatchCardProcLine.SaveBatchProcLines(typFML_BatchCard, typConnection)
            If bReturn Then bReturn = clsBatchCardPartsUsed.SavePartsUsed(typFML_BatchCard, typConnection)
            If bReturn Then bReturn = clsBatchCardCompletion.SaveBatchCardCompletions(typFML_BatchCard, typConnection)
            If bReturn Then bReturn = clsBatchCardCompletion.ReconcileBatchQTYTimeCards(typFML_BatchCard, True, typConnection)
            If bReturn Then bReturn = SaveAnyPalletLoads(typFML_BatchCard, typConnection)
            If bReturn Then bReturn = CheckScheduledQuantities(typFML_BatchCard, typConnection)

            ' The children are cancelled first and then rebuilt from the current parent.
            ' _TopMostMasterBatchID and this card's ID are passed so the new children link back to
            ' this card and to its top-most master batch.
            If bReturn And typFML_BatchCard._UpdateAllChildren = True Then 'Updating child batches after parent update has completed.

                bReturn = CancelChildBatchCards(typFML_BatchCard.ID, True, typConnection, prgProgress, lblProgress)

                'If this is a multi-stage batchcard need to save the child cards here.
                If bReturn Then bReturn = CreateSubBatchCards(typFML_BatchCard, True, lstUseFormUseWorkCentres, typFML_BatchCard._TopMostMasterBatchID, typFML_BatchCard.ID, typConnection, Nothing, prgProgress, lblProgress, Nothing)

            End If

            'ADD HISTORY ENTRY IF NOT PARTIAL/FULL COMPLETION
            If bReturn And Not typFML_BatchCard._IsCompletion Then bReturn = clsBatchCardHistory.InsertBatchCardHistory(typFML_BatchCard.ID, eBatchCardHistoryAction.Updated, True, typConnection)

            ' Both full and partial completions post transactions and, unless told not to, reverse
            ' consumable issues. Only a partial completion reapplies commitments, because part of
            ' the batch is still open.
            If typFML_BatchCard._IsCompletion Or typFML_BatchCard._IsPartialCompletion Then
                'DO COMPLETION TRANSACTIONS
                If bReturn Then bReturn = CreateTransactions(typFML_BatchCard, typConnection)

                'REVERSE CONSUMABLE TRANSACTIONS
                If bReturn And Not bDoNoRevConsumIssue Then bReturn = ReverseConsumableIssues(typFML_BatchCard, typConnection)

                If bReturn And typFML_BatchCard._IsPartialCompletion = True Then
                    'DO BATCH INVOICE ALLOCATIONS AND ONLY UPDATES THE COMMITTED VALUE.
                    bReturn = ReApplyCommittments(typFML_BatchCard.ID, bCurrentForecastFlag, typFML_BatchCard.WarehouseID, typConnection)
                End If

            Else
                ' A plain edit reapplies the commitments that were rolled back at the start. The
                ' same Completed test as the rollback is used, so the two always happen together.
                If typFML_BatchCard._OrigStatusID <> clsBatchCardStatusVar.GetValue(eBatchCardStatus.Completed, typConnection) Then

                    'DO BATCH INVOICE ALLOCATIONS AND ONLY UPDATES THE COMMITTED VALUE.
                    If bReturn Then bReturn = ReApplyCommittments(typFML_BatchCard.ID, bCurrentForecastFlag, typFML_BatchCard.WarehouseID, typConnection)
                End If
            End If

            If bReturn And typFML_BatchCard._UpdateCosts = True Then
                bReturn = UpdateProductCosts(typFML_BatchCard, typConnection)
            End If

            ' The parent status is only touched when the card belongs to a master batch. This runs
            ' after the card's own update, so the status query in UpdateMasterBatchStatus sees the
            ' new status inside the same transaction.
            If bReturn And typFML_BatchCard.MasterBatchID > 0 Then 'Update any parent batch statuses if necessary.
                bReturn = UpdateMasterBatchStatus(typFML_BatchCard, typConnection)
            End If

            ' A full completion reallocates the produced batches, telling ReAllocateBatches
            ' whether the card makes multiple products. Any other save runs ReAllocateUsedBatches
            ' instead.
            If bReturn And typFML_BatchCard._IsCompletion = True Then
                bReturn = clsBatchCardCompletion.ReAllocateBatches(typFML_BatchCard, typFML_BatchCard.MultipleProdFlag = TrueFalseErrorType.True, typConnection, -1)
            End If

            If bReturn And typFML_BatchCard._IsCompletion = False Then
                bReturn = clsBatchCardCompletion.ReAllocateUsedBatches(typFML_BatchCard, typConnection)
            End If

            If bReturn Then bReturn = clsPlanningCommon.ReconcileCompletionSchedules(typFML_BatchCard, typConnection)

            If bReturn Then bReturn = clsBatchCardOverCompLog.SaveBatchOverCompLogs(typFML_BatchCard, typConnection)

            ' A nested call never commits or rolls back. It only returns False, and the owning
            ' caller must roll back.
            If bWithinTxn = False Then
                If bReturn Then
                    bReturn = typConnection.dbcConnector.CommitTransaction
                End If

                If bReturn = False Then
                    'Roll back explicitly, a transaction can be committed but have 0 as the return value.
                    typConnection.dbcConnector.RollbackTransaction()
                    ' On a deadlock the work is rolled back and the whole save is re-run on the
                    ' same card object with the retry count raised by one. ShouldRetryDeadlock
                    ' decides from that count when to stop. The _Orig* snapshots are not changed
                    ' by the save, so the retry rolls back commitments from the same starting
                    ' state.
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        If clsCommonFunctions.IsDeadlock(typConnection.dbcConnector.GetErrorException, typConnection) Then
                            If clsCommonFunctions.ShouldRetryDeadlock(typConnection.dbcConnector, iRetryNumber, typConnection) Then
                                'Try again.
                                Return UpdateFML_BatchCard(typFML_BatchCard, lstUseFormUseWorkCentres, typConnection,
                                    prgProgress, lblProgress, bWithinTxn, bDoNoRevConsumIssue, iRetryNumber + 1)
                            Else
                                'Already retried, get out.
                                Return False
                            End If
                        Else
                            ' Any other database error is logged and then cleared, so a later call
                            ' on the shared connector does not pick up this stale error.
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                            typConnection.dbcConnector.ClearErrorException()
                        End If
                    End If

                End If
            End If

        Catch Ex As Exception
            ' An exception rolls back only a transaction this call began, and the method returns
            ' False.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Updates the master batch status to follow this card. InProgress sets the master to
    ''' InProgress. Entered sets it to Scheduled, but only when the card was originally Forecast or
    ''' ForecastProposed. Completed sets it to Completed once every non-cancelled card shares one
    ''' status. Any other status leaves the master unchanged and returns True. bReturn starts False,
    ''' so an exception also returns False.
    ''' </summary>
    Private Shared Function UpdateMasterBatchStatus(ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean

        Try
            Dim sSQL As String
            sSQL = ""

            Select Case clsBatchCardStatusVar.GetEnumValue(typBatchCard.StatusID, typConnection)
                Case eBatchCardStatus.InProgress
                    sSQL = clsMasterBatch.GetSQL_UpdateMasterBatchStatus(typBatchCard.MasterBatchID, eMasterBatchStatus.InProgress, typConnection)
                    bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                Case eBatchCardStatus.Entered
                    If typBatchCard._OrigStatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection) Or typBatchCard._OrigStatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnection) Then
                        sSQL = clsMasterBatch.GetSQL_UpdateMasterBatchStatus(typBatchCard.MasterBatchID, eMasterBatchStatus.Scheduled, typConnection)
                        bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                    Else
                        bReturn = True
                    End If

                Case eBatchCardStatus.Completed
                    'Cancelled child batch cards should not be checked.
                    sSQL = " SELECT DISTINCT StatusID FROM FML_BatchCard WHERE MasterBatchID = " & typBatchCard.MasterBatchID
                    sSQL &= " AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection)

                    Dim dstCheckStatus As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dstCheckStatus)
                        Case TrueFalseErrorType.Error
                            bReturn = False
                        Case TrueFalseErrorType.False
                            If dstCheckStatus.Tables(0).Rows.Count = 1 Then
                                sSQL = clsMasterBatch.GetSQL_UpdateMasterBatchStatus(typBatchCard.MasterBatchID, eMasterBatchStatus.Completed, typConnection)
                                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                            Else
                                bReturn = True
                            End If
                        ' No rows at all fails the save, since the saved card itself should appear
                        ' in the result.
                        Case TrueFalseErrorType.True
                            bReturn = False
                    End Select

                Case Else
                    bReturn = True
            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
        End Try
        Return bReturn
    End Function


End Class
