' Rolls up child batch card costs and checks that a parent's children are finished, reverses
' unused consumable issues with a negative pick job, and cancels a batch card together with its
' child cards. Cancellation reads the card, stops on an already cancelled or partly completed
' card, a record lock or a declined prompt, then clears schedules. It then marks the card
' Cancelled, settles its master batch, rolls back commitments, puts back excess stock, deletes the
' card's rows or writes history, and recurses into the children. Only the outermost call, made
' with bWithinTxn False, opens, commits or rolls back the transaction. Recursive calls pass True
' and share it. The lock type ID is cached in a shared field on first use.
Imports System.Data.SqlClient
Imports System.Windows.Forms

Imports CommonLibrary.clsGeneral
Imports CommonLibrary.clsGeneralMRP
Imports CommonLibrary.clsMRP
Imports CommonLibrary.frmPre_ParamList
Imports CommonLibrary.frmChangeDefaultMultiSearch

Imports ICS_Enums
Imports ICS_Enums.clsBatchCardEnums

Imports DBConnector.DBConnector
Imports DBConnector.DBAccess

Imports ManageParameters.ManageParams

Imports System.Drawing

Imports AdvancedTextBox

Partial Public Class clsBatchCard
Implements iGetDetails

''' <summary>
''' Cached record-lock type ID, shared by every call for the life of the process. Zero means it has
''' not been looked up yet. CancelBatchCard fills it on first use from the RECORD_LOCK_TYPE
''' parameter searched by NumField1, and nothing here resets it.
''' </summary>
Private Shared _lLockTypeID As Long

#Region "SUB BATCH COSTING"

#Region "Cost from Components"

    ''' <summary>
    ''' Returns one row per product made by the direct child cards of lBatchCardID that have Updated
    ''' status, with each cost column summed over those children. If anything throws, the error is
    ''' reported and the empty DataView created at the start is returned.
    ''' </summary>
    Private Shared Function GetSubBatchCardCosts( _
    ByVal lBatchCardID As Long, _
    ByVal typConnection As clsConnectionVars) _
    As DataView
        Dim dvReturn As New DataView
        Try
            Dim strSQL As String = ""
            ' Each child's cost is multiplied by its own QtyCompleted before summing. For example,
            ' two children of the same product with TotalMaterialCost 2.5 and quantities 10 and 4
            ' give 2.5*10 + 2.5*4 = 35.
            strSQL = "SELECT " &
                     "     SUM(TotalMaterialCost * QtyCompleted)  AS TotalMaterialCost " &
                     "   , SUM(TotalLabourCost * QtyCompleted) AS TotalLabourCost " &
                     "   , SUM(TotalOverheadCost * QtyCompleted) AS TotalOverheadCost " &
                     "   , SUM(TotalPackagingCost * QtyCompleted) AS TotalPackagingCost " &
                     "   , FML_BatchCard.ProductID "

            strSQL &= " FROM FML_BatchCard "
            strSQL &= " WHERE FML_BatchCard.ParentBatchCardID = " & lBatchCardID
            ' Children in any other status, including Cancelled, add nothing to the totals.
            strSQL &= " AND FML_BatchCard.StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Updated, typConnection)
            strSQL &= " GROUP BY ProductID "

            dvReturn = typConnection.dbcConnector.GetDataView(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvReturn

    End Function
#End Region

#Region "Called on Preboard Routine 2"


    ''' <summary>
    ''' Returns True, meaning the parent is not ready, when any direct child is neither Updated nor
    ''' Cancelled, and also on a database error or exception. Callers therefore treat any doubt as
    ''' blocking. It returns False only when the lookup finds no such child, which includes a card
    ''' with no children at all.
    ''' </summary>
    Private Shared Function ChildBatchesNotUpdated( _
    ByVal typBatchCard As cls_FML_BatchCard, _
    ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            strSQL &= " SELECT TOP 1 ID FROM FML_BatchCard "
            strSQL &= " WHERE FML_BatchCard.ParentBatchCardID = " & typBatchCard.ID
            ' TOP 1 makes this an existence check: a single offending child is enough.
            strSQL &= " AND FML_BatchCard.StatusID NOT IN(" & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Updated, typConnection) & ", " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection) & " ) "

            Dim dstTemp As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' DatasetIsEmpty returning True means no child blocks, so that case is the only path
            ' to False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstTemp)
                Case DBConnector.TrueFalseErrorType.Error
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    ' The warning names the parent's batch number, not the child that is still
                    ' open.
                    typConnection.chlHandler.MLMsg_Handler("clsBatchCard_15", MsgBoxStyle.Exclamation, {typBatchCard.BatchNumber})
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return True

    End Function
#End Region

#Region "Reverse Consumable Items"

    ''' <summary>
    ''' Builds one Completed pick job, flagged as a reversal, for the batch card. It has one line
    ''' for each used part whose product group is a concept-products group, each carrying the unused
    ''' quantity as a negative amount, and it is inserted through clsBatchPickJob. After an
    ''' exception it still returns True, so the caller sees the same result as a skipped reversal.
    ''' </summary>
    Public Shared Function ReverseConsumableIssues(ByVal typBatchCard As cls_FML_BatchCard, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim typPickJob As New cls_FML_BatchPickJob
            Dim lProductsGroupID As Long
            Dim dicProductGroups As New Dictionary(Of Long, Long)
            Dim TypDefault As New clsDefaultValueVar(typConnection, "BATCH_CARD")

            ' Nothing is reversed when there are no completion parts or when the first entry
            ' already has a positive UsedQty; only entry 0 is tested.
            If typBatchCard.CompletionPartsUsed.Count = 0 OrElse typBatchCard.CompletionPartsUsed(0).UsedQty > 0 Then
                Return True
            End If

            ' Reversal only runs when the BATCH_CARD default AUTO_ISSUE_CONSUME equals the
            ' configured Yes value.
            If Val(TypDefault.GetValue("AUTO_ISSUE_CONSUME", clsDefaultValueVar.EnumReturnValue.DefaultValue)) <> clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes) Then
                Return True
            End If

            ' Header values: the job is dated today, owned by the current user, already Completed,
            ' with zero PickQty and no outstanding flag.
            typPickJob.BatchCardID = typBatchCard.ID
            typPickJob.PickDate = Today
            typPickJob.EnteredByID = typConnection.chlHandler.UserID
            typPickJob.EnteredDate = Now()
            typPickJob.LastUpdated = Now()
            typPickJob.LastUserID = typConnection.chlHandler.UserID
            typPickJob.WarehouseID = typBatchCard.WarehouseID
            typPickJob.StatusID = clsParamVar.GetID(typConnection, "BATCH_PICK_JOB_STATUS", eBatchPickJobStatus.Completed)
            typPickJob.PickQty = 0
            typPickJob.OutstandingFlag = 0
            typPickJob.IsReversalFlag = DBConnector.YesNoType.Yes
            typPickJob._BatchNumber = typBatchCard.BatchNumber

            For index As Integer = 0 To typBatchCard.CompletionPartsUsed.Count - 1
                With typBatchCard.CompletionPartsUsed

                    ' Caches each product's group ID, so that three parts of the same product
                    ' cause only one GetProductGroupID lookup.
                    If dicProductGroups.ContainsKey(.Item(index).ProductID) = False Then
                        lProductsGroupID = clsProduct.GetProductGroupID(.Item(index).ProductID, typConnection)
                        dicProductGroups.Add(.Item(index).ProductID, lProductsGroupID)
                    End If

                    lProductsGroupID = dicProductGroups(.Item(index).ProductID)

                    ' The product group parameter's NumField1 is compared with ConceptProducts.
                    ' Parts in any other group get no reversal line.
                    If Val(clsParamVar.GetValue(typConnection, "PRODUCT_GROUP", ManageParameters.ReturnTypes.ID, lProductsGroupID, ManageParameters.ReturnTypes.NumField1)) = eProductGroups.ConceptProducts Then
                        typPickJob.PickJobLines.Add(PopulateReversalPickJobLine(.Item(index), typBatchCard.WarehouseID, typConnection))
                        ' IssueNo is overwritten on every match, so the header ends up with the
                        ' IssueNo of the last matching part.
                        typPickJob.IssueNo = .Item(index).IssueNo
                    End If
                End With
            Next
            Return clsBatchPickJob.InsertFML_BatchPickJob(typPickJob, True, False, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Wraps the single bin line built by PopulateReversalPickJobBin and copies its quantity, SOH
    ''' quantity and bin location up to the line, so that line and bin always agree. The UOM
    ''' conversion of 1 keeps the quantity in the part's own unit. On an exception the partly filled
    ''' line is still returned.
    ''' </summary>
    Private Shared Function PopulateReversalPickJobLine(ByVal typPartsUsed As cls_FML_BatchCardPartsUsed, ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_BatchPickJobLine
        Dim typPickJobLine As New cls_FML_BatchPickJobLine

        Try
            typPickJobLine.BatchBinLines.Add(PopulateReversalPickJobBin(typPartsUsed, lWarehouseID, typConnection))
            typPickJobLine.ProductID = typPartsUsed.ProductID
            typPickJobLine.ProductUOMID = typPartsUsed.UOMID
            typPickJobLine.Quantity = typPickJobLine.BatchBinLines(0).Quantity
            typPickJobLine.SOHQuantity = typPickJobLine.BatchBinLines(0).SOHQuantity
            typPickJobLine.MixName = typPartsUsed.MixName
            typPickJobLine._UOMConvQty = 1
            typPickJobLine._BinLocationID = typPickJobLine.BatchBinLines(0).BinLocationID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPickJobLine

    End Function

    ''' <summary>
    ''' Takes the bin location from the product-warehouse record for this warehouse and product, and
    ''' copies the lot details (serial batch, grade, use-by and manufacturing dates) from the used
    ''' part.
    ''' </summary>
    Private Shared Function PopulateReversalPickJobBin(ByVal typPartsUsed As cls_FML_BatchCardPartsUsed, ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_BatchPickJobBatchBin
        Dim _typPickJobBatchBin As New cls_FML_BatchPickJobBatchBin
        Try
            Dim typPWH As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(lWarehouseID, -1, typPartsUsed.ProductID, typConnection)

            _typPickJobBatchBin._ProductID = typPartsUsed.ProductID
            _typPickJobBatchBin._MixName = typPartsUsed.MixName
            _typPickJobBatchBin.SerialBatch = typPartsUsed.SerialBatch
            _typPickJobBatchBin.GradeID = typPartsUsed.GradeID
            _typPickJobBatchBin.UseByDate = typPartsUsed.UseByDate
            _typPickJobBatchBin.MfgDate = typPartsUsed.MfgDate
            _typPickJobBatchBin.BinLocationID = typPWH.BinLocationID
            _typPickJobBatchBin.PendingQty = 0
            ' The unused amount is negated. For example, picked 10 and used 4 gives Quantity and
            ' SOHQuantity of -6. If picked equals used, both are 0.
            _typPickJobBatchBin.Quantity = (typPartsUsed.PickedQty - typPartsUsed.UsedQty) * -1
            _typPickJobBatchBin.SOHQuantity = (typPartsUsed.PickedQty - typPartsUsed.UsedQty) * -1
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _typPickJobBatchBin
    End Function
#End Region

#End Region

#Region "BATCH CANCELLATION"
#Region "Mass Delete"

    ''' <summary>
    ''' Cancels one batch card and, through CancelChildBatchCards, its children. It returns True on
    ''' success, or when a bulk run meets a card that is already cancelled. bDeleteEntry removes the
    ''' card's rows instead of writing history. lTopLevelMasterBatchID names a master the caller
    ''' will delete itself. bBulkCancel suppresses the already-cancelled message and schedule
    ''' updates. The progress controls are only handed on to the child loop.
    ''' </summary>
    Public Shared Function CancelBatchCard( _
    ByVal lBatchCardID As Long, _
    ByVal bWithinTxn As Boolean, _
    ByVal typConnection As clsConnectionVars, _
    Optional ByVal bDeleteEntry As Boolean = False, _
    Optional ByVal lTopLevelMasterBatchID As Long = 0, _
    Optional ByRef prgProgressBar As ProgressBar = Nothing, _
    Optional ByRef lblProgress As Label = Nothing, _
    Optional ByVal bBulkCancel As Boolean = False _
    ) As Boolean
        Try
            Dim strUpdateSQL As String = ""
            Dim dstUpateStatus As DataSet
            Dim lStatusID As Long
            Dim strInUseBy As String = ""
            Dim strBatchNumber As String = ""
            Dim lWarehouseID As Long
            Dim bForecastOrProposed As Boolean
            Dim lMasterBatchID As Long

            ' Looked up once and then reused by every later call, including the recursive ones.
            If _lLockTypeID = 0 Then
                _lLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, "105", ManageParameters.SearchParam_SortByTypes.ID)
            End If

            strUpdateSQL = "SELECT StatusID, WarehouseID, BatchNumber, ParentBatchCardID, MasterBatchID, QtyCompleted FROM "
            strUpdateSQL &= " FML_BatchCard "
            strUpdateSQL &= " WHERE FML_BatchCard.ID = " & lBatchCardID

            ' The card is read before any transaction is opened here.
            dstUpateStatus = typConnection.dbcConnector.GetDataSet(strUpdateSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstUpateStatus)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    ' An unknown ID fails silently with no message.
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    lStatusID = dstUpateStatus.Tables(0).Rows(0).Item("StatusID")
                    lWarehouseID = Val(dstUpateStatus.Tables(0).Rows(0).Item("WarehouseID").ToString)
                    strBatchNumber = dstUpateStatus.Tables(0).Rows(0).Item("BatchNumber").ToString()
                    ' Forecast state is captured now because lStatusID may be replaced below. It
                    ' is later passed to RollbackCommitments.
                    bForecastOrProposed = ((lStatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection)) OrElse (lStatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnection)))
                    lMasterBatchID = dstUpateStatus.Tables(0).Rows(0).Item("MasterBatchID")

                    If lStatusID = 0 Then
                        ' Old Batches have a null StatusID, therefore treat them as Cancelled
                        lStatusID = CType(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection), Long)
                    End If

                    ' Only Cancelled cards and InProgress or Completed cards with some quantity
                    ' completed stop here. Every other status falls through to cancellation.
                    Select Case clsBatchCardStatusVar.GetEnumValue(lStatusID, typConnection)

                        Case eBatchCardStatus.Cancelled
                            ' Already cancelled - inform the user
                            If bBulkCancel Then
                                ' A bulk run treats an already cancelled card as done, so the run
                                ' continues and the card's children are not visited again.
                                Return True
                            Else
                                typConnection.chlHandler.MLMsg_Handler("clsBatchCard_2", MsgBoxStyle.Exclamation, {strBatchNumber})
                            End If
                            Return False

                        Case eBatchCardStatus.InProgress, eBatchCardStatus.Completed
                            ' InProgress or Completed cards with zero quantity completed are still
                            ' cancelled.
                            If dstUpateStatus.Tables(0).Rows(0).Item("QtyCompleted") > 0 Then
                                ' Partially complete - inform the user
                                typConnection.chlHandler.MLMsg_Handler("clsBatchCard_3", MsgBoxStyle.Exclamation, {strBatchNumber})
                                Return False
                            End If

                    End Select
            End Select

            ' Batch Card Not Cancelled
            ' Check if the record is being edited by someone else
            If clsRecordLock.CheckLock(_lLockTypeID, lBatchCardID, False, typConnection, strInUseBy) <> DBConnector.TrueFalseErrorType.False Then
                ' Reached when CheckLock returns True or Error, so a failed lock check blocks just
                ' as a held lock does. strInUseBy, filled by CheckLock, is shown to the user.
                typConnection.chlHandler.MLMsg_Handler("clsBatchCard_6", MsgBoxStyle.Exclamation, {strBatchNumber, strInUseBy})
                Return False
            End If

            ' Looks for any used-part row where more was picked than used, meaning stock is still
            ' out for this card.
            strUpdateSQL = "SELECT TOP 1 ID FROM FML_BatchCardPartsUsed WHERE BatchCardID = " & lBatchCardID & " AND PickedQty > UsedQty"
            dstUpateStatus = typConnection.dbcConnector.GetDataSet(strUpdateSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstUpateStatus)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    ' The confirmation is only asked when rows are not being deleted. A deleting
                    ' call proceeds without asking. Answering No stops the cancellation before
                    ' anything is written.
                    If bDeleteEntry = False AndAlso _
                    typConnection.chlHandler.MLMsg_Handler("clsBatchCard_18", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, {strBatchNumber}) = MsgBoxResult.No Then
                        Return False
                    End If
            End Select

            ' ClearSchedules is called before the transaction opened below, and a failure ends the
            ' cancellation.
            Dim objBatchPlanning As New clsBatchPlanning(eBatchSchedulingType.PlanOverManyDaysLeaveCurrent, typConnection)

            objBatchPlanning.BatchCardID = lBatchCardID

            ' SKIP Schedule updates if this is a Bulk Cancellation
            Dim bUpdateSchedule As Boolean = True
            ' Bulk cancellation clears schedules without updating them.
            If bBulkCancel Then
                bUpdateSchedule = False
            End If

            If Not objBatchPlanning.ClearSchedules(bUpdateSchedule, 0, typConnection) Then
                Return False
            End If

            strUpdateSQL = "UPDATE FML_BatchCard SET StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection)
            strUpdateSQL &= " WHERE ID = " & lBatchCardID

            ' Only the outermost call opens a transaction. Recursive child calls pass bWithinTxn
            ' True and run inside it.
            If Not bWithinTxn AndAlso Not typConnection.dbcConnector.BeginTransaction() Then Return False

            Dim bResult As Boolean = typConnection.dbcConnector.ExecTransaction(strUpdateSQL)

            ' After the status update, the remaining non-cancelled statuses of the same master
            ' batch decide what happens to the master.
            If lMasterBatchID > 0 And bResult Then
                strUpdateSQL = " SELECT DISTINCT StatusID FROM FML_BatchCard WHERE MasterBatchID = " & lMasterBatchID
                strUpdateSQL &= " AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection)
                dstUpateStatus = typConnection.dbcConnector.GetDataSet(strUpdateSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dstUpateStatus)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        bResult = False
                    ' No live cards remain on the master. When deleting, the master is removed
                    ' unless it is the top-level master that the caller removes; otherwise it is
                    ' marked Cancelled.
                    Case DBConnector.TrueFalseErrorType.True
                        If bDeleteEntry Then
                            If lTopLevelMasterBatchID = lMasterBatchID Then
                                ' the master batch being cancelled at the top level is removed by the calling code
                            Else
                                strUpdateSQL = clsMasterBatch.GetSQL_Delete_FML_MasterBatch(lMasterBatchID, typConnection)
                                bResult = typConnection.dbcConnector.ExecTransaction(strUpdateSQL)
                            End If
                        Else
                            strUpdateSQL = clsMasterBatch.GetSQL_UpdateMasterBatchStatus(lMasterBatchID, eMasterBatchStatus.Cancelled, typConnection)
                            bResult = typConnection.dbcConnector.ExecTransaction(strUpdateSQL)
                        End If
                    Case DBConnector.TrueFalseErrorType.False
                        ' The only status left among the master's other cards is Complete, so
                        ' the master is marked Completed.
                        If dstUpateStatus.Tables(0).Rows.Count = 1 AndAlso dstUpateStatus.Tables(0).Rows(0).Item("StatusID") = clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", eBatchCardStatus.Completed) Then
                            ' Any other mix of remaining statuses leaves the master unchanged.
                            strUpdateSQL = clsMasterBatch.GetSQL_UpdateMasterBatchStatus(lMasterBatchID, eMasterBatchStatus.Completed, typConnection)
                            bResult = typConnection.dbcConnector.ExecTransaction(strUpdateSQL)
                        End If
                End Select
            End If

            If bResult Then
                'remove the unissued stock
                bResult = RollbackCommitments(lBatchCardID, lWarehouseID, bForecastOrProposed, typConnection)
            End If

            'put back stock
            If bResult Then
                ' PutBackExcessStock gets a minimal card carrying only ID and warehouse, with
                ' today as the completion date.
                bResult = clsBatchCardPartsUsed.PutBackExcessStock(New cls_FML_BatchCard With {.ID = lBatchCardID, .WarehouseID = lWarehouseID, .CompletionDate = Today}, typConnection)
            End If

            ' this will remove most of the batch card but not its construction
            If bResult And bDeleteEntry Then
                ' Deleting also removes the card's history rows, which is why history is only
                ' written when not deleting.
                bResult = DeleteBatchLines(lBatchCardID, typConnection)
            End If

            ' Creating history record
            If bResult And bDeleteEntry = False Then
                bResult = clsBatchCardHistory.InsertBatchCardHistory(lBatchCardID, eBatchCardHistoryAction.Cancelled, True, typConnection)
            End If

            ' cancel child batches
            If bResult Then
                ' Children are cancelled after the parent, in the same transaction. A failure in
                ' any child makes bResult False, so the whole tree is rolled back by the outermost
                ' call.
                bResult = CancelChildBatchCards(lBatchCardID, bDeleteEntry, typConnection, prgProgressBar, lblProgress)
            End If

            If bResult And Not bWithinTxn Then
                ' Orphan correction runs once, only in the outermost call, after the whole tree
                ' has been cancelled or deleted.
                strUpdateSQL = GetSQL_CorrectOrphanedBatchCard(typConnection)

                bResult = typConnection.dbcConnector.ExecTransaction(strUpdateSQL)
            End If

            ' Complete or rollback transaction
            ' dont do this if there is a transaction active
            If Not bWithinTxn Then
                If bResult Then
                    ' A failed commit sets bResult False and so falls into the rollback branch
                    ' below.
                    bResult = typConnection.dbcConnector.CommitTransaction()
                End If

                If Not bResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' The stored error is reported and then cleared so that it does not surface on
                    ' the next operation using this connection.
                    If Not typConnection.dbcConnector.GetErrorException() Is Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        typConnection.dbcConnector.ClearErrorException()
                    End If
                End If
            End If
            ' With bWithinTxn True, nothing has been committed or rolled back here, and a False
            ' result leaves the rollback to the caller.
            Return bResult

        Catch ex As Exception
            ' An exception only rolls back when this call owns the transaction.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancels the direct children of a card inside the caller's transaction. Forecast,
    ''' ForecastProposed, Setup and Cancelled children are always passed to CancelBatchCard, and
    ''' Completed children only when QtyCompleted is 0. Other statuses, such as InProgress, are
    ''' skipped without a message. It returns True when there are no children or all passed children
    ''' succeed.
    ''' </summary>
    Private Shared Function CancelChildBatchCards(ByVal lBatchCardID As Long, _
                                                ByVal bDeleteEntry As Boolean, _
                                                ByVal typConnection As clsConnectionVars, _
                                                Optional ByRef prgProgressBar As ProgressBar = Nothing, _
                                                Optional ByRef lblProgress As Label = Nothing) As Boolean
        Try
            Dim strSQL As String = ""
            Dim bResult As Boolean
            Dim lMasterBatchID As Long
            Dim lNumberOfIterations As Integer
            strSQL = "SELECT ID, StatusID, QtyCompleted, MasterBatchID FROM FML_BatchCard WHERE ParentBatchCardID = " & lBatchCardID
            Dim dstBatchCards As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstBatchCards)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' The progress bar is only shown when there is more than one child.
                    If prgProgressBar IsNot Nothing AndAlso dstBatchCards.Tables(0).Rows.Count > 1 Then
                        prgProgressBar.Visible = True
                        prgProgressBar.Minimum = 0
                        prgProgressBar.Maximum = dstBatchCards.Tables(0).Rows.Count
                        prgProgressBar.Value = 0
                        prgProgressBar.Invalidate()
                        prgProgressBar.Update()

                        ' Sets how often the bar is redrawn. With 50 children or fewer it updates
                        ' on every row. With 120, CInt(2.4) gives 2, so it updates on every second
                        ' row; CInt rounds 2.5 to 2.
                        If prgProgressBar.Maximum <= 50 Then
                            lNumberOfIterations = 1
                        Else
                            lNumberOfIterations = CInt(prgProgressBar.Maximum / 50)
                        End If

                        If lblProgress IsNot Nothing Then
                            lblProgress.Visible = True
                            lblProgress.Text = "Cleaning up Batch cards..."
                            lblProgress.Invalidate()
                            lblProgress.Update()
                        End If
                    End If
                    For t As Integer = 0 To dstBatchCards.Tables(0).Rows.Count - 1
                        Select Case clsParamVar.GetEnum(typConnection, "BATCH_CARD_STATUS", dstBatchCards.Tables(0).Rows(t).Item("StatusID"))
                            Case eBatchCardStatus.Forecast, eBatchCardStatus.ForecastProposed, eBatchCardStatus.Setup, eBatchCardStatus.Cancelled

                                ' Only the master of the last child passed on is kept, and it is
                                ' used after the loop.
                                lMasterBatchID = dstBatchCards.Tables(0).Rows(t).Item("MasterBatchID")
                                ' A child that is already Cancelled is passed with bBulkCancel
                                ' True. CancelBatchCard then returns True straight away, without a
                                ' message and without revisiting that child's children. Passing 0
                                ' as the top-level master lets the child's own call delete its
                                ' master when deleting.
                                bResult = clsBatchCard.CancelBatchCard(dstBatchCards.Tables(0).Rows(t).Item("ID"), True, typConnection, bDeleteEntry, 0, prgProgressBar, lblProgress, _
                                    clsParamVar.GetEnum(typConnection, "BATCH_CARD_STATUS", dstBatchCards.Tables(0).Rows(t).Item("StatusID")) = eBatchCardStatus.Cancelled)
                                ' The first failing child stops the loop, and the caller rolls
                                ' back.
                                If bResult = False Then Return False
                            Case eBatchCardStatus.Completed
                                If Val(dstBatchCards.Tables(0).Rows(t).Item("QtyCompleted").ToString) = 0 Then
                                    lMasterBatchID = dstBatchCards.Tables(0).Rows(t).Item("MasterBatchID")
                                    bResult = clsBatchCard.CancelBatchCard(dstBatchCards.Tables(0).Rows(t).Item("ID"), True, typConnection, bDeleteEntry, 0, prgProgressBar, lblProgress)
                                    If bResult = False Then Return False
                                End If
                        End Select

                        ' Maximum is set again because a grandchild's cancellation, sharing the
                        ' same bar, may have changed it.
                        If prgProgressBar IsNot Nothing AndAlso dstBatchCards.Tables(0).Rows.Count > 1 AndAlso (t + 1) Mod lNumberOfIterations = 0 Then
                            prgProgressBar.Maximum = dstBatchCards.Tables(0).Rows.Count
                            prgProgressBar.Value = t + 1
                            prgProgressBar.Invalidate()
                            prgProgressBar.Update()
                        End If
                    Next
                    ' Runs whether or not bDeleteEntry is set. bResult starts False, so if no
                    ' child was passed on, no master is deleted.
                    If bResult And lMasterBatchID > 0 Then
                        strSQL = clsMasterBatch.GetSQL_Delete_FML_MasterBatch(lMasterBatchID, typConnection)
                        bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                        If Not bResult Then Return False
                    End If
            End Select
            ' Also reached when the card has no children.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Only reached after an exception.
        Return False
    End Function

    ''' <summary>
    ''' Deletes the card's dependent rows and then the card itself, sent as one batch of statements
    ''' through ExecTransaction in the current transaction.
    ''' </summary>
    Private Shared Function DeleteBatchLines(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""

            strSQL = "DELETE FROM FML_BatchCardLine WHERE BatchCardID = " & lBatchCardID & vbCrLf
            strSQL &= "DELETE FROM FML_BatchCardPartsUsed WHERE BatchCardID = " & lBatchCardID & vbCrLf
            strSQL &= "DELETE FROM FML_BatchCardCompletion WHERE BatchCardID = " & lBatchCardID & vbCrLf
            strSQL &= "DELETE FROM FML_BatchCardHistory WHERE BatchCardID = " & lBatchCardID & vbCrLf
            strSQL &= "DELETE FROM FML_BatchCardMaterial WHERE BatchCardID = " & lBatchCardID & vbCrLf
            strSQL &= "DELETE FROM FML_BatchCardProcLine WHERE BatchCardID = " & lBatchCardID & vbCrLf
            strSQL &= "DELETE FROM FML_BatchCard WHERE ID = " & lBatchCardID & vbCrLf

            Return typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a script that clears dangling references anywhere in FML_BatchCard, not just for one
    ''' card. A TopMostBatchCardID or ParentBatchCardID pointing at a missing card, or a
    ''' MasterBatchID pointing at a missing master, is set to 0. This is needed after cards or
    ''' masters have been deleted.
    ''' </summary>
    Public Shared Function GetSQL_CorrectOrphanedBatchCard(ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = String.Empty
        Try
            strSQL = " UPDATE FML_BatchCard SET TopMostBatchCardID = 0 " & vbCrLf
            strSQL &= " FROM FML_BatchCard BC " & vbCrLf
            strSQL &= " WHERE " & vbCrLf
            strSQL &= "    (NOT EXISTS (SELECT ID FROM FML_Batchcard WHERE BC.TopMostBatchCardID = FML_Batchcard.ID) " & vbCrLf
            strSQL &= "     AND BC.TopMostBatchCardID>0) " & vbCrLf
            strSQL &= " " & vbCrLf

            ' For example, a card whose ParentBatchCardID is 42 after card 42 was deleted gets
            ' ParentBatchCardID 0. References that are already 0 are left untouched.
            strSQL &= " UPDATE FML_BatchCard SET ParentBatchCardID = 0 " & vbCrLf
            strSQL &= " FROM FML_BatchCard BC " & vbCrLf
            strSQL &= " WHERE " & vbCrLf
            strSQL &= "    (NOT EXISTS (SELECT ID FROM FML_Batchcard WHERE BC.ParentBatchCardID = FML_Batchcard.ID) " & vbCrLf
            strSQL &= "     AND BC.ParentBatchCardID >0) " & vbCrLf
            strSQL &= " " & vbCrLf

            strSQL &= " UPDATE FML_BatchCard SET MasterBatchID = 0 " & vbCrLf
            strSQL &= " FROM FML_BatchCard BC " & vbCrLf
            strSQL &= " WHERE " & vbCrLf
            strSQL &= "    (NOT EXISTS (SELECT ID FROM FML_MasterBatch WHERE BC.MasterBatchID = FML_MasterBatch.ID) " & vbCrLf
            strSQL &= "     AND BC.MasterBatchID >0) " & vbCrLf
            strSQL &= " " & vbCrLf


        Catch ex As Exception
            ' On failure, the caller still receives a statement to run, which logs the error
            ' instead of correcting anything.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

#End Region

#End Region

End Class
