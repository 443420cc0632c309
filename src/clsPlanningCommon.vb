Imports DBConnector
Imports ManageParameters

Public Class clsPlanningCommon

    ''' <summary>
    ''' The CanBatchCardBeScheduled and CanStatusAllowScheduling overloads only take the status and
    ''' completed quantity from each type and call CanStatusAllowScheduling(Long, Decimal, ...).
    ''' bInProduction is passed through by reference, and any exception gives False.
    ''' </summary>
    Public Shared Function CanBatchCardBeScheduled(ByVal typBatchCard As cls_FML_BatchCard,
                                                   ByVal typConnection As clsConnectionVars,
                                                   Optional ByRef bInProduction As Boolean = False) As Boolean
        Try
            Return CanStatusAllowScheduling(typBatchCard.StatusID, typBatchCard.QtyCompleted, typConnection, bInProduction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    Public Shared Function CanBatchCardBeScheduled(ByVal typBatchCardPlan As cls_FML_BatchCardPlan,
                                                   ByVal typConnection As clsConnectionVars,
                                                   Optional ByRef bInProduction As Boolean = False) As Boolean
        Try
            Return CanStatusAllowScheduling(typBatchCardPlan._StatusID, _
                                           typBatchCardPlan._CompletedQty, _
                                           typConnection, bInProduction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    Public Shared Function CanBatchCardBeScheduled(ByVal typBatchToPlan As clsMasterBatchPlanning.clsBatchesToPlan,
                                                   ByVal typConnection As clsConnectionVars,
                                                   Optional ByRef bInProduction As Boolean = False) As Boolean
        Try
            Return CanStatusAllowScheduling(typBatchToPlan.lStatusID,
                                            typBatchToPlan.dCompletedQty,
                                            typConnection,
                                            bInProduction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    Public Shared Function CanStatusAllowScheduling(ByVal typItemToMove As clsPlanMoveScheduledItems.clsBatchesToMove.clsMoveItem,
                                                    ByVal typConnection As clsConnectionVars,
                                                    Optional ByRef bInProduction As Boolean = False) As Boolean
        Dim bReturn As Boolean = False

        Try
            bReturn = CanStatusAllowScheduling(typItemToMove.StatusID,
                                               typItemToMove.QtyCompleted,
                                               typConnection,
                                               bInProduction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    Public Shared Function CanStatusAllowScheduling(ByVal typBatchToPlan As clsMasterBatchPlanning.clsBatchesToPlan,
                                                    ByVal typConnection As clsConnectionVars,
                                                    Optional ByRef bInProduction As Boolean = False) As Boolean
        Dim bReturn As Boolean = False

        Try
            bReturn = CanStatusAllowScheduling(typBatchToPlan.lStatusID,
                                               typBatchToPlan.dCompletedQty,
                                               typConnection,
                                               bInProduction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    Public Shared Function CanStatusAllowScheduling(ByVal typBatchCard As cls_FML_BatchCard,
                                                    ByVal typConnection As clsConnectionVars,
                                                    Optional ByRef bInProduction As Boolean = False) As Boolean
        Dim bReturn As Boolean = False

        Try
            bReturn = CanStatusAllowScheduling(typBatchCard.StatusID, _
                                               typBatchCard.QtyCompleted, _
                                               typConnection, bInProduction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    Public Shared Function CanStatusAllowScheduling(ByVal typBatchCardPlan As cls_FML_BatchCardPlan,
                                                    ByVal typConnection As clsConnectionVars,
                                                    Optional ByRef bInProduction As Boolean = False) As Boolean
        Dim bReturn As Boolean = False

        Try
            bReturn = CanStatusAllowScheduling(typBatchCardPlan._StatusID, _
                                               typBatchCardPlan._CompletedQty, _
                                               typConnection, bInProduction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Checks if a new item can be put in the current schedule
    ''' </summary>
    Public Shared Function CanStatusAllowScheduling(ByVal lStatus As Long,
                                                    ByVal decCompletedQty As Decimal,
                                                    ByVal typConnection As clsConnectionVars,
                                                    Optional ByRef bInProduction As Boolean = False) As Boolean
        ' On an exception the handler is called and False is returned. bInProduction keeps
        ' whatever was set before the failure.
        Dim bReturn As Boolean = False

        Try
            ' Set from the completed quantity before the status check. Completed and Updated force
            ' it to True, while Cancelled, In Progress and all other statuses keep this value.
            bInProduction = decCompletedQty > 0

            'Shouldn't even be here if it had a settings of finished - it would have come directly to History
            Select Case lStatus
                ' Status IDs come from clsBatchCardStatusVar and are converted with Val. The cases
                ' are tried in order, so each case that does not match costs one lookup.
                Case Val(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Completed, typConnection, ReturnTypes.ID))
                    bReturn = False
                    bInProduction = True 'Had a status of completed

                Case Val(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ReturnTypes.ID))
                    'If it was cancelled then it should be in history or be deleted.
                    bReturn = False

                Case Val(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Updated, typConnection, ReturnTypes.ID))
                    bReturn = False 'It had a status of Updated. An item with a status of updated can mean only that there are existing Process Schedules
                    bInProduction = True

                Case Val(clsBatchCardStatusVar.GetValue(eBatchCardStatus.InProgress, typConnection, ReturnTypes.ID))
                    'So here we need to check to see if there is already work done against the job.
                    'If not then we can change the process and WC assignment
                    If decCompletedQty > 0 Then
                        bReturn = False
                    Else
                        bReturn = True
                    End If

                Case Else
                    ' Any status not listed, including one that matches none of the lookups,
                    ' allows scheduling.
                    bReturn = True 'All other statuses, then allow to schedule.
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' This sub writes the revised entries to the DB and update the buffer with the new IDs
    ''' </summary>
    Public Shared Function WriteOutBufferCurrentSchedules(ByRef dtvScheduleBuffer As DataView,
                                                          ByVal typConnection As clsConnectionVars,
                                                          Optional ByRef glNewBatchPlanIDs As List(Of Long) = Nothing,
                                                          Optional ByRef lBatchCardPlanID As Long = 0,
                                                          Optional ByVal bMergeIfExists As Boolean = False) As Boolean

        Try
            Dim typNewPlan As New cls_FML_BatchCardPlan
            ' Rows with an ID of zero or below are not yet in the database, and only they are
            ' inserted or merged.
            dtvScheduleBuffer.RowFilter = "ID <= 0 " 'Only create entries for added or updated items

            For Each drwPlan As DataRowView In dtvScheduleBuffer
                typNewPlan = clsBatchCardPlan.Populate_FML_BatchCardPlan(drwPlan, typConnection)

                clsBatchCardPlan.InsertOrMergeFML_BatchCardPlan(typNewPlan,
                                                                typConnection,
                                                                glNewBatchPlanIDs,
                                                                lBatchCardPlanID)
                ' Writing the new ID back makes the row look saved, so a later call with the same
                ' filter does not insert it twice.
                drwPlan.Item("ID") = typNewPlan.ID  ''Needed for later changes to stop duplicates

                drwPlan.EndEdit()
            Next

            ' Reached only after every row was written. If an exception occurs, the view keeps the
            ' filter set above.
            dtvScheduleBuffer.RowFilter = "" 'Reset the filter
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Datviews don't revert the buffer in Erps like they do in Windows Apps
    ''' </summary>
    Public Shared Sub RevertBufferCurrentSchedules(ByRef dtvScheduleBuffer As DataView,
                                                   ByVal bAlsoRevertFixedEntries As Boolean,
                                                   ByVal typConnection As clsConnectionVars,
                                                   Optional ByVal lBatchCardID As Long = 0)
        Try
            ' A missing buffer is a no-op.
            If dtvScheduleBuffer Is Nothing Then
                Exit Sub
            End If

            'Clear buffer and repopulate
            Dim strFilter As String = ""
            ' Rows with ID 0 are always removed, and rows with a negative ID only when
            ' bAlsoRevertFixedEntries is set. Rows with a positive ID are never removed. A batch
            ' card ID of zero or below means all batch cards.
            If lBatchCardID > 0 Then
                If bAlsoRevertFixedEntries Then
                    strFilter = " BatchCardID = " & lBatchCardID.ToString & " AND ID <= 0 "
                Else
                    strFilter = " BatchCardID = " & lBatchCardID.ToString & " AND ID = 0 "
                End If
            Else
                If bAlsoRevertFixedEntries Then
                    strFilter = "ID <= 0 "
                Else
                    strFilter = "ID = 0 "
                End If
            End If

            dtvScheduleBuffer.RowFilter = strFilter 'Only create entries for added or updated items
            ' Deleting a row drops it from a view of current rows, so Count falls by one on each
            ' pass and index 0 always points at the next row to remove.
            While dtvScheduleBuffer.Count > 0
                dtvScheduleBuffer.Delete(0)
            End While

            dtvScheduleBuffer.RowFilter = "" 'Clear filter

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' This sub defines the CardPlans of the referenced batches that haven't been (partially) completed
    ''' The Completions have occured to remove that part of the BatchPlans
    ''' </summary>
    Private Shared Function GetBatchCardPlansMinusCompletions(ByVal typBatchCard As cls_FML_BatchCard,
                                                              ByVal typConnection As clsConnectionVars) As List(Of cls_FML_BatchCardPlan)
        Dim lstReturn As New List(Of cls_FML_BatchCardPlan)
        Try

            ' The returned plans keep the order of this list. Callers pair them by index with a
            ' fresh GetFML_BatchCardPlans result for the same batch card.
            lstReturn = clsBatchCardPlan.GetFML_BatchCardPlans(typBatchCard.ID, typConnection)
            For Each typCardPlan In lstReturn

                For Each Line As cls_FML_BatchCardCompletion In typBatchCard.CompletionLines
                    ' Only completions that are not reversed, have no reversing completion and
                    ' whose quantity is unchanged since loading are subtracted here. New or edited
                    ' completions are left for ReconcileCompletionSchedules to place.
                    If Line.IsReversed = YesNoType.No And _
                        Line.ReverseCompletionID = 0 And _
                        Line._OrigActualQty = Line.ActualQty Then

                        ' A completion belongs to a plan when it falls in the 24 hours from the
                        ' plan's shift start, start included and end excluded, on the same work
                        ' centre and shift.
                        If Line.CompletionDate.Subtract(typCardPlan.ShiftStartDate).TotalHours >= 0 And _
                            Line.CompletionDate.Subtract(typCardPlan.ShiftStartDate).TotalHours < 24 And _
                            typCardPlan.WorkCentreID = Line.WorkCentreID And _
                            Line.ShiftID = typCardPlan.ShiftID Then

                            Dim decQty As Decimal
                            If Line.UOMID <> typBatchCard.UOMID Then
                                decQty = clsUnitOfMeasure.GetUnitOfMeasureQty(Line.UOMID,
                                                                              typBatchCard.UOMID,
                                                                              typBatchCard.ProductID,
                                                                              Line.ActualQty,
                                                                              typConnection)
                            Else
                                decQty = Line.ActualQty
                            End If

                            ' The quantity stops at zero rather than going negative. Several
                            ' matching completions are subtracted in turn. Example: a plan of 100
                            ' with completions of 30 and 90 gives 70, then 0.
                            If decQty > typCardPlan.Quantity Then
                                typCardPlan.Quantity = 0
                            Else
                                typCardPlan.Quantity -= decQty
                            End If
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try

        ' On an exception the list is returned as reduced so far.
        Return lstReturn
    End Function

    ''' <summary>
    ''' At a minimum this function will attempt to reconcile the BatchCardPlans list with the Batchcard.Completionlines (or if a minimum it will attempt to remove the Batchcard.Completionlines entries from teh BatchplanLines besides mathcing quantity. Things may or may not get moved
    ''' </summary>
    Public Shared Function ReconcileCompletionSchedules(ByVal typBatchCard As cls_FML_BatchCard,
                                                        ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim clsPlanning As New clsBatchPlanning(eBatchSchedulingContents.ConfirmRealSchedule, _
                                                    eBatchSchedulingType.PlanOverManyDaysLeaveCurrent, _
                                                    typConnection)
            Dim decRunningBatchBalance As Decimal = 0
            Dim bSuccess As Boolean = True

            ' Only batch cards flagged as a full or partial completion touch the plans. Anything
            ' else returns True with no change.
            If typBatchCard._IsCompletion Or typBatchCard._IsPartialCompletion Then
                clsPlanning.BatchCardID = typBatchCard.ID
                clsPlanning.DatePossibleStart = typBatchCard.ScheduledDate
                clsPlanning.DateMustBeReady = typBatchCard.ScheduledEndDate
                clsPlanning.PrepareForQuantity = typBatchCard.Quantity

                ' When FindBatchSchedule fails, each new completion is placed into the plans one
                ' by one. When it succeeds, only a full completion trims the existing plans.
                If Not clsPlanning.FindBatchSchedule(typConnection, decRunningBatchBalance) Then
                    Dim decOpenQuantity As Decimal = 0
                    Dim decTotalQuantity As Decimal = 0

                    'Need this total to decide to run a new schedule or not.
                    Dim colCompletionsMade As New List(Of cls_FML_BatchCardCompletion)
                    For Each Line As cls_FML_BatchCardCompletion In typBatchCard.CompletionLines


                        Dim decCompQty As Decimal = 0

                        If Line.UOMID <> typBatchCard.UOMID Then
                            decCompQty = clsUnitOfMeasure.GetUnitOfMeasureQty(Line.UOMID,
                                                                          typBatchCard.UOMID,
                                                                          typBatchCard.ProductID,
                                                                          Line.ActualQty,
                                                                          typConnection)

                        Else
                            decCompQty = Line.ActualQty
                        End If

                        ' This is the opposite of the filter in GetBatchCardPlansMinusCompletions.
                        ' A line whose quantity changed since loading, is positive and is not
                        ' reversed counts as a new completion. Those lines are not yet deducted
                        ' from the short plans.
                        If Line.ActualQty <> Line._OrigActualQty And _
                           Line.ActualQty > 0 And _
                           Line.IsReversed = YesNoType.No Then

                            decOpenQuantity = decOpenQuantity + decCompQty

                            colCompletionsMade.Add(Line.Clone(typConnection))
                        End If
                        decTotalQuantity = decTotalQuantity + decCompQty

                    Next

                    'Reduce the quantity of new or existing batchplans line by the new completion
                    'Reduce the running batchplan quantities accoridgly.
                    'if overage push onto the next line. CheckRunningBatchcardQuantity should be false after each schedule modification
                    'If the running totals are less than the effective remaining batch then we need to create a new one
                    'If a line is filled then we are limited to a max over production of 5%. (Thus if a shell will hold 1000 and 1100 cereal is loaded in then the extra 100 means nothing gets placed into row 2

                    For Each Line As cls_FML_BatchCardCompletion In colCompletionsMade
                        Dim intDependencyDepth As Integer
                        Dim bMatched As Boolean = False
                        Dim dtmCompletionDate As Date = Line.CompletionDate
                        Dim decTempRunningBatchQty As Decimal = 0
                        Dim typHighestExisitngBatchPlan As New cls_FML_BatchCardPlan


                        'This section of code reduces the flexibility of the plans by setting the completion date as the forced date. We can change this later.
                        'If adjusting the first available line causes an underflow then it spills into the next latest batch plan.
                        Dim decCompQty As Decimal
                        If Line.UOMID <> typBatchCard.UOMID Then
                            decCompQty = clsUnitOfMeasure.GetUnitOfMeasureQty(Line.UOMID,
                                                                          typBatchCard.UOMID,
                                                                          typBatchCard.ProductID,
                                                                          Line.ActualQty,
                                                                          typConnection)

                        Else
                            decCompQty = Line.ActualQty
                        End If

                        ' Both lists are read again for every completion, after the writes made
                        ' for the previous one.
                        Dim lstBatchPlans As List(Of cls_FML_BatchCardPlan) = clsBatchCardPlan.GetFML_BatchCardPlans(typBatchCard.ID, _
                                                                                                                  typConnection)

                        Dim lstShortBatchPlans As List(Of cls_FML_BatchCardPlan) = GetBatchCardPlansMinusCompletions(typBatchCard, _
                                                                                                                  typConnection)

                        ' When several plans match, the last one in list order wins.
                        ' intDependencyDepth ends as the depth of the last plan in the list,
                        ' matched or not, and a newly inserted plan takes that depth.
                        For Each typCardPlan In lstBatchPlans

                            If dtmCompletionDate.Subtract(typCardPlan.ShiftStartDate).TotalHours >= 0 And _
                            dtmCompletionDate.Subtract(typCardPlan.ShiftStartDate).TotalHours < 24 Then
                                If typCardPlan.ShiftID = Line.ShiftID AndAlso _
                                typCardPlan.WorkCentreID = Line.WorkCentreID Then

                                    ' Cloned so that changes to the matched plan do not alter the
                                    ' entry in lstBatchPlans that the reduction loop walks.
                                    typHighestExisitngBatchPlan = typCardPlan.Clone
                                    bMatched = True
                                End If
                            End If
                            'we are looking for the lowest one by following the dependcy depth.
                            intDependencyDepth = typCardPlan.DependencyDepth
                        Next

                        For Each CardPlan As cls_FML_BatchCardPlan In lstShortBatchPlans
                            ' Total still open across all plans after saved completions. The
                            ' reduction below runs only when this total covers the quantity to
                            ' remove.
                            decTempRunningBatchQty += CardPlan.Quantity
                        Next

                        Dim typShift As cls_Shift = clsShift.GetShift(Line.ShiftID, typConnection)
                        ' A matching plan with a positive quantity is enlarged. Otherwise a new
                        ' plan is inserted for the completion's shift and work centre.
                        If bMatched AndAlso typHighestExisitngBatchPlan.Quantity > 0 Then 'The existing entry needs to be reduced (or removed?) in size 

                            'If a line is partially filled then we shuld throw in what we can or need.
                            Dim clsTempBatchPlan As New cls_FML_BatchCardPlan
                            For Each typShortPlan As cls_FML_BatchCardPlan In lstShortBatchPlans
                                If typHighestExisitngBatchPlan.ID = typShortPlan.ID Then
                                    clsTempBatchPlan = typShortPlan.Clone
                                    Exit For
                                End If
                            Next
                            If clsTempBatchPlan.Quantity >= decCompQty Then
                                'This might happen because another part of this batch is also running on this line
                                'Unless we split this again
                                Dim decNewProdTime As Decimal = typHighestExisitngBatchPlan.DurationHours * (1 + decCompQty / typHighestExisitngBatchPlan.Quantity)
                                Dim decTemp As Decimal 'To stop the addition of doubles isse

                                'We need to recalculate a few things because we may have eaten out the hearts of the schedules
                                decTemp = decCompQty
                                typHighestExisitngBatchPlan.Quantity += decTemp

                                typHighestExisitngBatchPlan.DurationHours = decNewProdTime
                                If typHighestExisitngBatchPlan.DurationHours > typShift.Duration.TotalHours Then typHighestExisitngBatchPlan.DurationHours = typShift.Duration.TotalHours
                                bSuccess = clsBatchCardPlan.UpdateFML_BatchCardPlan(typHighestExisitngBatchPlan, typConnection)

                                'We then need to adjust the BatchPlanLines entries
                                'This may push the value below the remainder.
                                clsTempBatchPlan.Quantity -= decTemp

                                ' With nothing left to place, the reduction block below is
                                ' skipped, because it needs decCompQty > 0.
                                decCompQty = 0 'We placed the entire amount into exisitng lines
                            Else 'This little follows on from the case above
                                ' Only the part beyond what is still open on the matched plan is
                                ' added to it. The same part is carried on and taken off the plans
                                ' in order below. Example: 60 open and a completion of 100 add 40
                                ' and leave decCompQty at 40.
                                Dim decQtyRemain As Decimal = decCompQty - clsTempBatchPlan.Quantity
                                Dim decNewProdTime As Decimal = typHighestExisitngBatchPlan.DurationHours * (1 + decQtyRemain / typHighestExisitngBatchPlan.Quantity)
                                Dim decTemp As Decimal 'To stop the addition of doubles issue

                                'We need to recalculate a few things because we may have eaten out the hearts of the schedules
                                decTemp = decQtyRemain
                                typHighestExisitngBatchPlan.Quantity += decTemp

                                typHighestExisitngBatchPlan.DurationHours = decNewProdTime
                                If typHighestExisitngBatchPlan.DurationHours > typShift.Duration.TotalHours Then typHighestExisitngBatchPlan.DurationHours = typShift.Duration.TotalHours
                                bSuccess = clsBatchCardPlan.UpdateFML_BatchCardPlan(typHighestExisitngBatchPlan, typConnection)

                                'We then need to adjust the BatchPlanLines entries
                                'This may push the value below the remainder.
                                clsTempBatchPlan.Quantity = 0

                                decCompQty = decQtyRemain
                            End If
                            'As we cannot modify the decTempRunningBatchQty for the WC Leg of the bachcardplan we can only hope that the END=TOTAL=Sum of Batches loops fix it 
                        Else 'There is a significant gap and thus a new/additional entry needs to be put in . The balance needs to be assigned.
                            'Need to extend the END date anya and recalc everything if it already exisited. This inserted entry may be more or less than teh necessary amoutn
                            'The adjustments must occur later otherwise teh check on exceeding of the total quantity ids impacted.
                            'Here we assume that there is NO or LARGER total first production time.
                            Dim typFP As New cls_FML_ProcedureFinProduct
                            typFP = clsProcedureFinProduct.GetFML_ProcedureFinProduct(" WHERE [ProcedureID] = " & typBatchCard.ProcedureID & " AND [ProductID] = " & typBatchCard.ProductID, typConnection)
                            typHighestExisitngBatchPlan = New cls_FML_BatchCardPlan
                            With typHighestExisitngBatchPlan
                                .Quantity = decCompQty
                                .BatchCardID = typBatchCard.ID
                                .ShiftID = Line.ShiftID


                                .WorkCentreID = Line.WorkCentreID
                                ' The new plan starts at the actual start of the completion's
                                ' shift, and BatchDateTime is set to the same value.
                                .ShiftStartDate = clsShift.GetShiftActualStartDateTime(typShift, Line.CompletionDate, typConnection, True, True)

                                .TopMostMasterBatchID = typBatchCard._TopMostMasterBatchID
                                .UOMID = typBatchCard.UOMID
                                .WarehouseID = typBatchCard.WarehouseID

                                .BatchDateTime = .ShiftStartDate
                                .DependencyDepth = intDependencyDepth


                                ' A zero rate gives a zero duration instead of a division by zero.
                                ' Example: 500 units at 125 per hour is 4 hours, capped at the
                                ' shift length.
                                If typFP.UnitsPerHour = 0 Then
                                    .DurationHours = 0
                                Else
                                    .DurationHours = .Quantity / typFP.UnitsPerHour
                                End If

                                If .DurationHours > typShift.Duration.TotalHours Then .DurationHours = typShift.Duration.TotalHours
                            End With

                            bSuccess = clsBatchCardPlan.InsertFML_BatchCardPlan(typHighestExisitngBatchPlan, typConnection)

                            'We don't account for the time added to job by the new Batchcardline. It is added afterward
                            'We dont adjust the RunningBatchQty. It is done later. Overcome the total qty will, however, remain an issue (Testing overcomes this though as the balance is distributed at eh same ratio as originally planned.)
                        End If

                        'We need to reduce the BatchCardPlanLines (BatchCardPlan) quantites or in other words, remove completed parts of old jobs.
                        'The first thing we do is grab the last (longest time) batch for the specific completion.
                        'The upstream jobs may generally take longer to run so their ShiftstartDate should be less than those downstream or adjacents.
                        'We cannot however guarantee that this is the case to we will look at the start date only if it overlaps.

                        If bSuccess AndAlso decTempRunningBatchQty >= decCompQty And decCompQty > 0 Then
                            Dim intIndex As Integer = 0

                            ' Walks both lists by the same index, so it relies on
                            ' GetBatchCardPlansMinusCompletions returning plans in the same order
                            ' as GetFML_BatchCardPlans. Entry i of the short list is the part
                            ' still open of entry i of the full list.
                            Do While decCompQty > 0 And intIndex < lstShortBatchPlans.Count
                                If intIndex >= lstBatchPlans.Count Then
                                    Exit Do
                                End If

                                If lstShortBatchPlans(intIndex).Quantity >= decCompQty Then
                                    ' Duration shrinks by the same ratio as quantity and is
                                    ' computed before the quantity is reduced. Example: 6 hours
                                    ' for 300 units, removing 100, gives 6 × 200 / 300 = 4 hours.
                                    ' The Quantity > 0 test keeps the divisor nonzero.
                                    If lstBatchPlans(intIndex).Quantity > 0 Then lstBatchPlans(intIndex).DurationHours *= (lstBatchPlans(intIndex).Quantity - decCompQty) / lstBatchPlans(intIndex).Quantity
                                    lstBatchPlans(intIndex).Quantity -= decCompQty

                                    decCompQty = 0

                                    ' A plan reduced to zero or below is deleted instead of
                                    ' updated.
                                    If lstBatchPlans(intIndex).Quantity <= 0 Then
                                        bSuccess = clsBatchCardPlan.Delete_FML_BatchCardPlan(lstBatchPlans(intIndex), typConnection)
                                    Else
                                        bSuccess = clsBatchCardPlan.UpdateFML_BatchCardPlan(lstBatchPlans(intIndex), typConnection)
                                    End If

                                ElseIf lstShortBatchPlans(intIndex).Quantity > 0 Then
                                    decCompQty -= lstShortBatchPlans(intIndex).Quantity
                                    lstBatchPlans(intIndex).Quantity = 0
                                    bSuccess = clsBatchCardPlan.Delete_FML_BatchCardPlan(lstBatchPlans(intIndex), typConnection)
                                End If

                                intIndex += 1
                            Loop
                        End If
                        ' Stops at the first failed write. Plan writes already made for earlier
                        ' completions stay in place.
                        If bSuccess = False Then Exit For
                    Next
                Else
                    'Now we reduce the existing BatchCardPlanlines
                    If typBatchCard._IsCompletion Then
                        'Reduce the size of the lines so that they match the lstShortBatchPlans

                        Dim lstBatchPlans As List(Of cls_FML_BatchCardPlan) = clsBatchCardPlan.GetFML_BatchCardPlans(typBatchCard.ID,
                                                                                                                      typConnection)

                        Dim lstShortBatchPlans As List(Of cls_FML_BatchCardPlan) = GetBatchCardPlansMinusCompletions(typBatchCard,
                                                                                                                      typConnection)


                        For Each typShortPlan As cls_FML_BatchCardPlan In (From IndexA As cls_FML_BatchCardPlan In lstShortBatchPlans)
                            If typShortPlan.Quantity > 0 Then
                                Dim intIndex As Integer = lstShortBatchPlans.IndexOf(typShortPlan)
                                Dim decNewQty As Decimal = lstBatchPlans.ElementAt(intIndex).Quantity

                                ' The new quantity is the planned quantity minus what is still
                                ' open, and the duration is scaled by the same ratio. Example:
                                ' planned 100 with 30 open becomes 70, with duration × 70 / 100.
                                ' Plans with nothing open are skipped.
                                decNewQty -= typShortPlan.Quantity
                                lstBatchPlans(intIndex).DurationHours *= decNewQty / lstBatchPlans(intIndex).Quantity
                                lstBatchPlans(intIndex).Quantity = decNewQty
                                ' Only an exact zero deletes the plan.
                                If decNewQty = 0 Then
                                    lstBatchPlans(intIndex).Quantity = 0
                                    bSuccess = clsBatchCardPlan.Delete_FML_BatchCardPlan(lstBatchPlans(intIndex), typConnection)
                                Else
                                    bSuccess = clsBatchCardPlan.UpdateFML_BatchCardPlan(lstBatchPlans(intIndex), typConnection)
                                End If
                            End If

                        Next
                    End If
                End If

                ' Reports the outcome of the last plan write made.
                bReturn = bSuccess
            Else
                'Dont' do anything as the completion stuff has not been placed in the schedules yet. Just go on.
                bReturn = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    Public Shared Function GetScheduledStartDate(ByVal typBatchCard As cls_FML_BatchCard,
                                                 ByVal typConnection As clsConnectionVars) As Date
        ' Stays Date.MinValue when the batch card has no row or the query fails. A DBNull value
        ' cannot convert to Date, so it ends in the handler and also returns Date.MinValue.
        Dim dtmReturn As New Date
        Try
            Dim strSQL As String = ""
            strSQL = " SELECT ScheduledDate FROM [FML_BatchCard] WHERE ID = " & typBatchCard.ID
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    dtmReturn = dtsData.Tables(0).Rows(0).Item(0)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return dtmReturn
    End Function

    Public Shared Function GetScheduledStartDate(ByVal typMasterBatch As cls_FML_MasterBatch,
                                                 ByVal typConnection As clsConnectionVars) As Date
        ' Same rules as the batch card overload, reading ScheduleStartDate from the master batch.
        Dim dtmReturn As New Date
        Try
            Dim strSQL As String = ""
            strSQL = " SELECT ScheduleStartDate FROM [FML_MasterBatch] WHERE ID = " & typMasterBatch.ID
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    dtmReturn = dtsData.Tables(0).Rows(0).Item(0)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return dtmReturn
    End Function

    ''' <summary>
    ''' This routine checks whether the specific flag is set by the eMainSchedule flags.
    ''' The extraction of the referenced part needs to be done by a direct compateria with the 
    ''' binary equivalent of the decimal entries (e.g. for the eMainSchedule flags is ConfirmRealSchedule + MakeTempScheduleFirst) which in this case is 4+8 = 12
    ''' A direct binary comparison is done with 12 .. so .AND. = .OR. essentially 4 = 4 
    ''' </summary>
    Public Shared Function IsFlagSet(ByVal eMainScheduleFlags As eBatchSchedulingFlags,
                                     ByVal eFlagToCheck As eBatchSchedulingFlags,
                                     ByVal typConnection As clsConnectionVars) As Boolean
        Try
            ' Any shared bit counts, so a combined eFlagToCheck returns True if just one of its
            ' bits is set. A zero eFlagToCheck always returns False. Example: 12 checked against 2
            ' gives 0, so False.
            If (eMainScheduleFlags And eFlagToCheck) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return False
    End Function


    Public Shared Function GetBatchCardFromBuffer(ByVal BCID As Long,
                                                  ByRef sdBuffer As SortedDictionary(Of Long, cls_FML_BatchCard),
                                                  ByVal typConnection As clsConnectionVars,
                                                  Optional ByVal bAddToBuffer As Boolean = True) As cls_FML_BatchCard

        Dim typReturn As New cls_FML_BatchCard
        Try
            ' The Count test adds nothing to ContainsKey. A hit returns the cached instance
            ' itself, so changes the caller makes show up in later lookups.
            If sdBuffer IsNot Nothing AndAlso
               (sdBuffer.Count > 0 And sdBuffer.ContainsKey(BCID)) Then

                typReturn = sdBuffer.Item(BCID)
            Else
                typReturn = clsBatchCard.GetFML_BatchCard(BCID,
                                                          typConnection,
                                                          False,
                                                          True)

                If bAddToBuffer Then
                    ' sdBuffer is ByRef, so a buffer created here is handed back to the caller.
                    ' Add cannot clash with an existing key, because this branch runs only when
                    ' the key is missing.
                    If sdBuffer Is Nothing Then sdBuffer = New SortedDictionary(Of Long, cls_FML_BatchCard)
                    sdBuffer.Add(BCID, typReturn)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try

        ' On an exception the result is whatever was set before it, at worst an empty new
        ' cls_FML_BatchCard.
        Return typReturn
    End Function

    Public Shared Function GetProcedureFromBuffer(ByVal ProcID As Long,
                                                  ByRef sdBuffer As SortedDictionary(Of Long, cls_FML_Procedure),
                                                  ByVal typConnection As clsConnectionVars,
                                                  Optional ByVal bAddToBuffer As Boolean = True) As cls_FML_Procedure

        Dim typReturn As New cls_FML_Procedure
        Try
            ' Same caching rules as GetBatchCardFromBuffer.
            If sdBuffer IsNot Nothing AndAlso
               (sdBuffer.Count > 0 And sdBuffer.ContainsKey(ProcID)) Then

                typReturn = sdBuffer.Item(ProcID)
            Else
                typReturn = clsProcedure.GetFML_Procedure(ProcID,
                                                          typConnection,
                                                          True)

                If bAddToBuffer Then
                    If sdBuffer Is Nothing Then sdBuffer = New SortedDictionary(Of Long, cls_FML_Procedure)
                    sdBuffer.Add(ProcID, typReturn)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Identifies a work centre and shift pair. The stored connection is used only for error
    ''' reporting.
    ''' </summary>
    Public Class clsWCShift
        Implements IEquatable(Of clsWCShift)

        Public _lWorkCentreID As Long
        Public _lShiftID As Long
        Private _typConnection As clsConnectionVars

        Public Sub New(ByVal lWorkCentreID As Long,
                       ByVal lShiftID As Long,
                       ByVal typConnection As clsConnectionVars)
            _lWorkCentreID = lWorkCentreID
            _lShiftID = lShiftID
            _typConnection = typConnection
        End Sub

        ''' <summary>
        ''' Equal when the work centre and shift IDs match, and the connection is not compared.
        ''' List(Of T).Contains and IndexOf use this method. A Nothing argument raises an exception
        ''' that is logged and gives False.
        ''' </summary>
        Public Overloads Function Equals(typWCShift As clsWCShift) As Boolean Implements IEquatable(Of clsWCShift).Equals
            Try
                If _lWorkCentreID = typWCShift._lWorkCentreID And
                   _lShiftID = typWCShift._lShiftID Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex,
                                                      MsgBoxStyle.Critical)
            End Try
            Return False
        End Function

    End Class

End Class
