' Inserts a batch card with all of its dependent records, and turns forecast batch cards into
' entered ones together with the other cards of their master batch and all of their descendants.
' InsertFML_BatchCard builds one SQL batch: a variable holding the number expression from
' GenerateBatchNumber, then the INSERT from GetSQL_Insert_FML_BatchCard. It then reads back the
' new ID and stored number and calls the child save routines in a fixed chain, where each step
' runs only if the previous one returned True. ConfirmForecast checks the card, then hands off to
' ConfirmOtherBatchCards and the recursive ConfirmBatchChildren, which repeat the same status,
' commitment and on-order sequence for each card. All SQL goes through the single transaction held
' by the connector in typConnection, and bWithinTxn tells a method that its caller owns begin,
' commit and rollback.
Imports AdvancedTextBox.clsAdvancedTextBox
Imports DBConnector
Imports DBConnector.clsDBConnector
Imports ManageParameters.clsManageParameters
Imports YieldMatrixBase.clsYieldMatrixBase
Imports CentralHandlerLibrary
Imports CommonLibrary.clsCommonFunctions
Imports CommonLibrary.clsCommonFunctions.clsNotes
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Link
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.UI
Imports System.Windows.Forms

Imports DevExpress.XtraPrinting.Preview
Imports System.Drawing.Printing


Partial Public Class clsBatchCard
    Implements AdvancedTextBox.iGetDetails



    ''' <summary>
    ''' Shared cache of the BATCH_CARD default values. It is built on the first GenerateBatchNumber
    ''' call using that call's connection, and every later call reuses it whatever connection it is
    ''' given.
    ''' </summary>
    Private Shared _typDefault As clsDefaultValueVar


    ''' <summary>
    ''' Returns True only if the header insert and every following step succeed. It writes back onto
    ''' typFML_BatchCard: ID, BatchNumber, _OrigBatchNumber and, for the top-most card,
    ''' TopMostBatchCardID. When bWithinTxn is True nothing is committed or rolled back here, so the
    ''' caller must act on the result.
    ''' </summary>
    Public Shared Function InsertFML_BatchCard(ByVal typFML_BatchCard As cls_FML_BatchCard, ByVal lstUseFormWorkCentres As List(Of cls_FML_FMWorkCentre), ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bUseBatchNumAsPrefix As Boolean = False, Optional ByRef lstExtraMasterBatchIDs As List(Of Long) = Nothing, Optional ByVal lTopMostBatchCardID As Long = 0, Optional ByVal bIsTopMostBC As Boolean = False, Optional ByRef prgProgress As ProgressBar = Nothing, Optional ByRef lblProgress As Label = Nothing, Optional ByVal lstNewBCQty As List(Of clsForceBatchQty) = Nothing, Optional ByVal iRetryNumber As Integer = 0) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            ' Both Forecast and ForecastProposed count as forecast. The flag is passed to
            ' ReApplyCommittments so the commitments are recorded as forecast ones.
            Dim bIsForecast As Boolean = (typFML_BatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection)) Or (typFML_BatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnection))

            ' A non-top-most card inherits the top-most ID handed down by its caller. A top-most
            ' card cannot know its own ID until after the insert, so it is set further down.
            If Not bIsTopMostBC Then typFML_BatchCard.TopMostBatchCardID = lTopMostBatchCardID
            'Add the SQL required to generate the batch number
            sSQL = "DECLARE @BatchNumber AS NVarchar(20) " & vbCrLf &
                   " SET @BatchNumber = (" & GenerateBatchNumber(typFML_BatchCard, bUseBatchNumAsPrefix, typConnection) & ") "

            ' The INSERT uses @BatchNumber as the value of its BatchNumber column, so the number
            ' is resolved on the server within the same batch, after the DECLARE/SET prefix.
            sSQL &= GetSQL_Insert_FML_BatchCard(typFML_BatchCard, "@BatchNumber", typConnection)

            ' When this call owns the transaction it opens it here, and a failure to begin returns
            ' False before any SQL runs. When bWithinTxn is True the caller must already have
            ' begun one.
            If Not bWithinTxn AndAlso Not typConnection.dbcConnector.BeginTransaction Then Return False
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult Then
                ' The identity is read straight after the header insert, before any child save
                ' routine runs further SQL on the same connector.
                typFML_BatchCard.ID = typConnection.dbcConnector.Identity
                If bIsTopMostBC Then
                    typFML_BatchCard.TopMostBatchCardID = typFML_BatchCard.ID
                    lTopMostBatchCardID = typFML_BatchCard.ID
                End If
            End If

            If bResult Then
                ' The number was produced inside SQL, so the object only learns it by reading back
                ' the stored row.
                sSQL = "SELECT BatchNumber FROM FML_BatchCard WHERE ID = " & typFML_BatchCard.ID
                Dim dsGetBatchNumber As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                ' If the read-back is empty or fails, BatchNumber stays unchanged, but bResult
                ' remains True and the save continues.
                If typConnection.dbcConnector.DatasetIsEmpty(dsGetBatchNumber) = DBConnector.TrueFalseErrorType.False Then
                    typFML_BatchCard.BatchNumber = dsGetBatchNumber.Tables(0).Rows(0).Item("BatchNumber").ToString
                    ' Set only when still blank, so a card that already has an original number
                    ' keeps it for the history record.
                    If typFML_BatchCard._OrigBatchNumber = "" Then typFML_BatchCard._OrigBatchNumber = typFML_BatchCard.BatchNumber 'For the history
                End If
            End If

            ' The child records are saved only after the header exists, because each routine
            ' receives the card object whose ID has just been set. The first False skips every
            ' later step.
            If bResult Then bResult = clsBatchCardProduct.SaveBatchCardProducts(typFML_BatchCard, typConnection)
            If bResult Then bResult = clsBatchCardLine.SaveBatchCardLines(typFML_BatchCard, typConnection)
            If bResult Then bResult = clsBatchCardMaterial.SaveMaterials(typFML_BatchCard, typConnection)
            If bResult Then bResult = clsBatchCardProcLine.SaveBatchProcLines(typFML_BatchCard, typConnection)
            If bResult Then bResult = clsBatchCardPartsUsed.SavePartsUsed(typFML_BatchCard, typConnection)
            If bResult Then bResult = clsBatchCardCompletion.SaveBatchCardCompletions(typFML_BatchCard, typConnection)
            ' Reconciling time-card quantities runs after completions are saved, so it sees the
            ' completion rows written just before it.
            If bResult Then bResult = clsBatchCardCompletion.ReconcileBatchQTYTimeCards(typFML_BatchCard, True, typConnection)
            If bResult Then bResult = SaveAnyPalletLoads(typFML_BatchCard, typConnection)
            'Must include the history
            If bResult Then bResult = clsBatchCardHistory.InsertBatchCardHistory(typFML_BatchCard.ID, eBatchCardHistoryAction.Created, True, typConnection)

            ' A full or partial completion creates transactions. Only a partial completion also
            ' reapplies commitments, while a full completion does not. Any other card reapplies
            ' commitments, as a forecast if bIsForecast is set.
            If typFML_BatchCard._IsCompletion Or typFML_BatchCard._IsPartialCompletion Then
                If bResult Then bResult = CreateTransactions(typFML_BatchCard, typConnection)
                If bResult And typFML_BatchCard._IsPartialCompletion Then bResult = ReApplyCommittments(typFML_BatchCard.ID, bIsForecast, typFML_BatchCard.WarehouseID, typConnection)
            Else
                If bResult Then bResult = ReApplyCommittments(typFML_BatchCard.ID, bIsForecast, typFML_BatchCard.WarehouseID, typConnection)
            End If

            ' Runs only when _CreateSubBatches is set. It passes this card's new ID and the
            ' top-most master batch ID, plus the form work centres, progress controls and forced
            ' quantities received by this call.
            If bResult And typFML_BatchCard._CreateSubBatches Then bResult = CreateSubBatchCards(typFML_BatchCard, typFML_BatchCard._CreateAllLevels, lstUseFormWorkCentres, typFML_BatchCard._TopMostMasterBatchID, typFML_BatchCard.ID, typConnection, lstExtraMasterBatchIDs, prgProgress, lblProgress, lstNewBCQty)

            ' Product costs are recalculated only when the card asks for it through _UpdateCosts.
            If bResult And typFML_BatchCard._UpdateCosts Then bResult = UpdateProductCosts(typFML_BatchCard, typConnection)
            If bResult Then bResult = clsBatchCardOverCompLog.SaveBatchOverCompLogs(typFML_BatchCard, typConnection)

            ' Commit and rollback happen only when this call owns the transaction. Inside a
            ' caller's transaction a failure just returns False.
            If Not bWithinTxn Then
                If bResult Then bResult = typConnection.dbcConnector.CommitTransaction
                If Not bResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        ' On a deadlock the whole insert is run again recursively with the same
                        ' arguments and iRetryNumber + 1. ShouldRetryDeadlock decides whether
                        ' another attempt is allowed, and if it is not, False is returned without
                        ' reporting the error.
                        If clsCommonFunctions.IsDeadlock(typConnection.dbcConnector.GetErrorException, typConnection) Then
                            If clsCommonFunctions.ShouldRetryDeadlock(typConnection.dbcConnector, iRetryNumber, typConnection) Then
                                Return InsertFML_BatchCard(typFML_BatchCard, lstUseFormWorkCentres, typConnection, bWithinTxn, bUseBatchNumAsPrefix, lstExtraMasterBatchIDs, lTopMostBatchCardID, bIsTopMostBC, prgProgress, lblProgress, lstNewBCQty, iRetryNumber + 1)
                            Else
                                Return False
                            End If
                        Else
                            ' A non-deadlock error is reported once and then cleared, so a later
                            ' call on the same connector does not pick it up again.
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                            typConnection.dbcConnector.ClearErrorException()
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' An unexpected exception rolls back only a transaction this call began. A caller's
            ' transaction is left for the caller to roll back.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Converts a single top-level Forecast card to Entered, then confirms the other cards of its
    ''' master batch and all of its descendants. It returns False after showing a message when the
    ''' card is missing, not in Forecast status, or is itself a child card.
    ''' </summary>
    Public Shared Function ConfirmForecast(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bFromMasterBatchConfirm As Boolean = False) As Boolean
        Try
            Dim bResult As Boolean = True
            Dim sSQL As String = ""
            Dim dsGet As DataSet
            Dim lstNewMasterBatchIDs As New List(Of Long)
            Dim lWarehouseID As Long
            Dim lMasterBatchID As Long
            Dim bIsMultipleProduct As Boolean

            sSQL = "SELECT StatusID, BatchNumber, ParentBatchCardID, WarehouseID, MasterBatchID, MultipleProdFlag FROM FML_BatchCard WHERE ID = " & lBatchCardID
            dsGet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' The code treats -1 as a query error and 1 as no matching row. Any other value means
            ' the card row is present.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsGet)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case 1
                    typConnection.chlHandler.MLMsg_Handler("clsBatchCard_7", MsgBoxStyle.Exclamation)
                    Return False
                Case Else
                    ' Only the plain Forecast status is accepted here. A ForecastProposed card is
                    ' rejected with the same message that names its batch number.
                    If dsGet.Tables(0).Rows(0).Item("StatusID") <> clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection) Then
                        'only forecast entries can be converted to normal
                        typConnection.chlHandler.MLMsg_Handler("clsBatchCard_5", MsgBoxStyle.Exclamation, dsGet.Tables(0).Rows(0).Item("BatchNumber").ToString)
                        Return False
                    End If

                    ' Val over ToString turns a null or empty parent into 0, so only a positive
                    ' parent ID marks a child card. Child cards are confirmed through their parent
                    ' by ConfirmBatchChildren.
                    If Val(dsGet.Tables(0).Rows(0).Item("ParentBatchCardID").ToString) > 0 Then
                        typConnection.chlHandler.MLMsg_Handler("clsBatchCard_8", MsgBoxStyle.Exclamation)
                        Return False
                    End If
                    ' These values are read before the transaction opens, so the lookup and checks
                    ' never leave a transaction open.
                    lWarehouseID = dsGet.Tables(0).Rows(0).Item("WarehouseID")
                    lMasterBatchID = dsGet.Tables(0).Rows(0).Item("MasterBatchID")
                    bIsMultipleProduct = dsGet.Tables(0).Rows(0).Item("MultipleProdFlag")

                    ' With bWithinTxn True, bResult keeps its initial True and the caller's
                    ' transaction is used.
                    If Not bWithinTxn Then bResult = typConnection.dbcConnector.BeginTransaction

                    If bResult Then
                        sSQL = "UPDATE FML_BatchCard SET StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)
                        sSQL &= " WHERE ID = " & lBatchCardID
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If

                    ' Sibling cards are confirmed unless the card has no master batch or the
                    ' caller is confirming the master batch itself.
                    If bResult And Not bFromMasterBatchConfirm And lMasterBatchID > 0 Then bResult = clsBatchCard.ConfirmOtherBatchCards(lMasterBatchID, lBatchCardID, typConnection)
                    ' The commitments recorded while the card was a forecast are removed first.
                    ' They are then reapplied with the forecast flag False, so they count as firm
                    ' commitments.
                    If bResult Then bResult = RollbackCommitments(lBatchCardID, lWarehouseID, True, typConnection) 'Because the forecasts where committed as forecasts
                    If bResult Then bResult = ReApplyCommittments(lBatchCardID, False, lWarehouseID, typConnection)

                    If bResult Then
                        ' A multiple-product card updates on-order quantities from its product
                        ' rows, and any other card from its completion rows.
                        If bIsMultipleProduct Then
                            sSQL = clsBatchCardProduct.GetSQL_UpdateOnOrderQty(lBatchCardID, False, typConnection)
                        Else
                            sSQL = clsBatchCardCompletion.GetSQL_UpdateOnOrderQty(lBatchCardID, False, typConnection)
                        End If
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If

                    ' Descendants are confirmed only after this card's own status, commitments and
                    ' on-order quantities are updated.
                    If bResult Then bResult = ConfirmBatchChildren(lBatchCardID, typConnection)

                    If Not bWithinTxn Then
                        If bResult Then bResult = typConnection.dbcConnector.CommitTransaction
                        If Not bResult Then
                            typConnection.dbcConnector.RollbackTransaction()
                            If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                                typConnection.dbcConnector.ClearErrorException()
                            End If
                        End If
                    End If
                    Return bResult
            End Select
        Catch ex As Exception
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs entirely inside the caller's transaction and never begins, commits or rolls back. The
    ''' master batch is set to Scheduled first, so a later False leaves that update for the caller
    ''' to roll back.
    ''' </summary>
    Private Shared Function ConfirmOtherBatchCards(ByVal lMasterBatchID As Long, ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = clsMasterBatch.GetSQL_UpdateMasterBatchStatus(lMasterBatchID, eMasterBatchStatus.Scheduled, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bResult Then Return False

            ' The card already being confirmed by the caller is left out, so it is not processed
            ' twice.
            sSQL = "SELECT ID, WarehouseID, MultipleProdFlag FROM FML_BatchCard WHERE MasterBatchID = " & lMasterBatchID & " AND ID <> " & lBatchCardID
            Dim dsOtherCards As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim i As Integer
            Dim lWarehouseID As Long
            Dim bIsMultipleProduct As Boolean

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsOtherCards)
                Case -1
                    Return False
                ' With no sibling cards there is nothing to confirm, and True is returned with the
                ' master batch already marked Scheduled.
                Case 1
                    Return True
                Case Else
                    ' The user is asked before the siblings are changed, while the transaction is
                    ' still open. Answering No returns False, which makes ConfirmForecast roll
                    ' back the whole confirmation.
                    If typConnection.chlHandler.MLMsg_Handler("clsBatchCard_9", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return False
                    For i = 0 To dsOtherCards.Tables(0).Rows.Count - 1
                        With dsOtherCards.Tables(0).Rows(i)
                            ' The ByVal parameter is reused as the loop's current card ID. It no
                            ' longer holds the excluded card after this point.
                            lBatchCardID = .Item("ID")
                            lWarehouseID = .Item("WarehouseID")
                            bIsMultipleProduct = .Item("MultipleProdFlag")
                            sSQL = "UPDATE FML_BatchCard SET StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)
                            sSQL &= " WHERE ID = " & lBatchCardID
                            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                            ' Each sibling goes through the same steps as the main card:
                            ' commitments rolled back and reapplied as non-forecast, on-order
                            ' quantities updated, then its descendants confirmed.
                            If bResult Then bResult = RollbackCommitments(lBatchCardID, lWarehouseID, True, typConnection) 'Because the forecasts where committed as forecasts
                            If bResult Then bResult = ReApplyCommittments(lBatchCardID, False, lWarehouseID, typConnection)

                            If bResult Then
                                If bIsMultipleProduct Then
                                    sSQL = clsBatchCardProduct.GetSQL_UpdateOnOrderQty(lBatchCardID, False, typConnection)
                                Else
                                    sSQL = clsBatchCardCompletion.GetSQL_UpdateOnOrderQty(lBatchCardID, False, typConnection)
                                End If
                                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                            End If

                            If bResult Then bResult = ConfirmBatchChildren(lBatchCardID, typConnection)

                            ' Processing stops at the first sibling that fails, and the False
                            ' result is returned to ConfirmForecast.
                            If Not bResult Then Exit For
                        End With
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function
    'called recursively until no more children
    Private Shared Function ConfirmBatchChildren(ByVal lParentBatchID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim bResult As Boolean

            ' Only direct children are selected here. Deeper levels are reached through the
            ' recursive call for each child, so the tree is walked depth-first.
            sSQL = "SELECT ID, BatchNumber, ParentBatchCardID, WarehouseID, MasterBatchID, MultipleProdFlag FROM FML_BatchCard WHERE ParentBatchCardID = " & lParentBatchID
            Dim dsBatch As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim lTmpBatchCardID As Long
            Dim i As Integer
            Dim lWarehouseID As Long
            Dim lMasterBatchID As Long
            ' Any other result from DatasetIsEmpty reaches the final Return with bResult still at
            ' its default False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsBatch)
                Case -1
                    Return False
                    'Added for performance optimisation. It can get hit a lot of times
                Case 1
                    Return True
                    'Set the status of any child batch cards to Entered and reapply their commitments.
                    'This recurses down through the children.
                Case 0
                    For i = 0 To dsBatch.Tables(0).Rows.Count - 1
                        With dsBatch.Tables(0).Rows(i)
                            lTmpBatchCardID = .Item("ID")
                            lWarehouseID = .Item("WarehouseID")
                            lMasterBatchID = .Item("MasterBatchID")
                            Dim bIsMultipleProduct As Boolean = .Item("MultipleProdFlag")
                            sSQL = "UPDATE FML_BatchCard SET StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)
                            sSQL &= " WHERE ID = " & lTmpBatchCardID & vbCrLf
                            ' The child's master batch is set to Scheduled in the same statement
                            ' batch as the status change, so both succeed or fail together.
                            If lMasterBatchID > 0 Then sSQL &= clsMasterBatch.GetSQL_UpdateMasterBatchStatus(lMasterBatchID, eMasterBatchStatus.Scheduled, typConnection)
                            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

                            If bResult Then bResult = RollbackCommitments(lTmpBatchCardID, lWarehouseID, True, typConnection)
                            If bResult Then bResult = ReApplyCommittments(lTmpBatchCardID, False, lWarehouseID, typConnection)

                            If bResult Then
                                If bIsMultipleProduct Then
                                    sSQL = clsBatchCardProduct.GetSQL_UpdateOnOrderQty(lTmpBatchCardID, False, typConnection)
                                Else
                                    sSQL = clsBatchCardCompletion.GetSQL_UpdateOnOrderQty(lTmpBatchCardID, False, typConnection)
                                End If
                                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                            End If

                            ' The recursion ends at a card with no children, where Case 1 returns
                            ' True. A failure anywhere below is passed up and stops this loop.
                            If bResult Then bResult = ConfirmBatchChildren(lTmpBatchCardID, typConnection)
                            If Not bResult Then Exit For
                        End With
                    Next
            End Select
            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Private Shared Function GenerateBatchNumber(ByVal typFML_BatchCard As cls_FML_BatchCard, ByVal bUseBatchNumAsPrefix As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim sBatchNumberSQL As String = ""
            'The new batch numbering method (use double digit year - two digit month - followed by the user generated number)
            If _typDefault Is Nothing Then _typDefault = New clsDefaultValueVar(typConnection, "BATCH_CARD")
            ' Year-and-month numbering is used only when the SCHED_DATE_BATCH_NUM default equals
            ' the Yes value.
            If CLng(Val(_typDefault.GetValue("SCHED_DATE_BATCH_NUM", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes) Then
                ' An existing card keeps its current number when DO_NOT_ALTER_NUMBER is Yes.
                ' Otherwise it is renumbered with the scheduled year and month.
                If typFML_BatchCard.ID > 0 AndAlso _typDefault.GetValue_DefaultValue("DO_NOT_ALTER_NUMBER") = clsYesNoVar.Yes(typConnection) Then
                    Return typConnection.dbcConnector.Str2SQL(typFML_BatchCard.BatchNumber)
                End If
                With typFML_BatchCard.ScheduledDate
                    ' The prefix is the last two digits of the four-digit year followed by the
                    ' zero-padded month. For example, year 2031 and month 7 give
                    ' "2031".Substring(2) = "31" plus "07", which is "3107".
                    sBatchNumberSQL = .Year.ToString("00").Substring(2) + .Month.ToString("00") 'Uses schedule date for the next year and month in sequence
                End With
            Else
                'If not using the new method, 
                'if this is not a new batch card - then don't reassign the batch card - this is to accommodate partial completions
                If typFML_BatchCard.ID > 0 Then Return typConnection.dbcConnector.Str2SQL(typFML_BatchCard.BatchNumber)
            End If

            ' A sub card uses the BATCH_CARD_SUB sequence with the card's current BatchNumber as
            ' its prefix. Every other card uses the BATCH_CARD sequence with the year-month prefix
            ' or an empty one.
            If bUseBatchNumAsPrefix Then
                sReturn = clsCommonFunctions.GenerateNumber(typConnection, "BATCH_CARD_SUB", typFML_BatchCard.BatchNumber, "", False, "", 0, False) 'Sub batch cards are given the parent batch number as a prefix
            Else
                sReturn = clsCommonFunctions.GenerateNumber(typConnection, "BATCH_CARD", sBatchNumberSQL, "", False, "", 0, False)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' The column list and the VALUES list must stay in the same order and have the same count,
    ''' because each value is matched only by its position. sBatchNumberSQL is inserted as is, so it
    ''' may be a variable name or any SQL expression.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_BatchCard(ByVal typFML_BatchCard As cls_FML_BatchCard, ByVal sBatchNumberSQL As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFML_BatchCard
                ' Strings go through Str2SQL and dates through Date2SQL. Numeric and flag
                ' properties are concatenated with VB's default string conversion.
                sSQL = " INSERT INTO [FML_BatchCard] "
                sSQL &= " ( "
                sSQL &= "  [BatchNumber] "
                sSQL &= ", [FormulaID] "
                sSQL &= ", [ProcedureID] "
                sSQL &= ", [FMWorkCentreID] "
                sSQL &= ", [EnteredDate] "
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [ScheduledDate] "
                sSQL &= ", [ScheduledEndDate] "
                sSQL &= ", [Quantity] "
                sSQL &= ", [UOMID] "
                sSQL &= ", [Labelling] "
                sSQL &= ", [Packaging] "
                sSQL &= ", [Notes] "
                sSQL &= ", [Active] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUserID] "

                sSQL &= ", [StartBatchTime] "
                sSQL &= ", [FinishBatchTime] "
                sSQL &= ", [Hours] "
                sSQL &= ", [OverheadHours] "
                sSQL &= ", [PercYield] "
                sSQL &= ", [ConformFlag] "

                sSQL &= ", [QCSpecGravity] "
                sSQL &= ", [QCDateTested] "

                sSQL &= ", [StatusID] "
                sSQL &= ", [PrintVersion] "
                sSQL &= ", [CompletedPrintFlag] "
                sSQL &= ", [CompletionDate] "
                sSQL &= ", [TestedByID] "
                sSQL &= ", [ReviewedByID] "
                sSQL &= ", [IssuedDate] "
                sSQL &= ", [WarehouseID] "
                sSQL &= ", [MasterBatchID] "
                sSQL &= ", [QtyCompleted] "
                sSQL &= ", [ProductID] "

                sSQL &= ", [TotalLabourCost] "
                sSQL &= ", [TotalMaterialCost] "
                sSQL &= ", [TotalOverheadCost] "
                sSQL &= ", [TotalPackagingCost] "
                sSQL &= ", [FormulaQty] "
                sSQL &= ", [ParentBatchCardID] "
                sSQL &= ", [TopMostBatchCardID] "
                sSQL &= ", [ActivePickJobID] "
                sSQL &= ", [PickedQty] "

                sSQL &= ", [TargetAmount] "
                sSQL &= ", [TargetUOMID] "
                sSQL &= ", [MultipleProdFlag] "
                sSQL &= ", [EstDueDate] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & sBatchNumberSQL 'Batch number
                sSQL &= ", " & .FormulaID
                sSQL &= ", " & .ProcedureID
                sSQL &= ", " & .FMWorkCentreID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                ' EnteredByID and LastUserID both come from the handler's current user, not from
                ' the card object. LastUpdated uses the server clock through getdate().
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ScheduledDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ScheduledEndDate)
                sSQL &= ", " & .Quantity
                sSQL &= ", " & .UOMID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Labelling)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Packaging)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & .Active
                sSQL &= ", getdate() " 'LastUpdated
                sSQL &= ", " & typConnection.chlHandler.UserID 'LastUserID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.StartBatchTime)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.FinishBatchTime)
                sSQL &= ", " & .Hours
                sSQL &= ", " & .OverheadHours
                sSQL &= ", " & .PercYield
                sSQL &= ", " & .ConformFlag

                sSQL &= ", " & .QCSpecGravity
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.QCDateTested)

                sSQL &= ", " & .StatusID
                sSQL &= ", " & .PrintVersion
                sSQL &= ", " & .CompletedPrintFlag
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CompletionDate)
                sSQL &= ", " & .TestedByID
                sSQL &= ", " & .ReviewedByID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.IssuedDate)
                sSQL &= ", " & .WarehouseID
                sSQL &= ", " & .MasterBatchID
                sSQL &= ", " & .QtyCompleted
                sSQL &= ", " & .ProductID

                sSQL &= ", " & .TotalLabourCost
                sSQL &= ", " & .TotalMaterialCost
                sSQL &= ", " & .TotalOverheadCost
                sSQL &= ", " & .TotalPackagingCost
                sSQL &= ", " & .FormulaQty
                sSQL &= ", " & .ParentBatchCardID
                sSQL &= ", " & .TopMostBatchCardID
                sSQL &= ", " & .ActivePickJobID
                sSQL &= ", " & .PickedQty

                sSQL &= ", " & .TargetAmount
                sSQL &= ", " & .TargetUOMID
                sSQL &= ", " & .MultipleProdFlag
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EstDueDate)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On an exception the returned SQL is a call to LogCriticalError instead of an INSERT.
            ' InsertFML_BatchCard then executes that call in place of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

End Class
