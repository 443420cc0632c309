Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports ICS_Security
Imports ICS_Enums
Imports StdGrid
Imports CommonLibrary
Imports DBConnector
Imports ManageParameters
Imports System.Data.SqlClient
Imports System.Windows.Forms

''' <summary>
''' Apart from GetDetails, every member is Shared and receives its database connector, error handler
''' and parameter lookups through the clsConnectionVars argument, so nothing here keeps state
''' between calls except what is written to the passed objects.
''' </summary>
Public Class clsMasterBatch
    Implements iGetDetails

#Region "Populate / Get / Save / List"
    ''' <summary>
    ''' Populate typFML_MasterBatch
    ''' </summary>
    ''' <param name="dtsDataSet">Dataset containing the parameter values</param>
    ''' <param name="lRow">The row to be populated within the dataset</param>
    ''' <remarks></remarks>
    Public Shared Function Populate_FML_MasterBatch( _
        ByVal dtsDataset As DataSet, _
        ByVal typConnection As clsConnectionVars, _
        Optional ByVal lRow As Long = 0) As cls_FML_MasterBatch
        ' A fresh empty object is returned whenever the dataset has no rows or fails, so callers
        ' tell "not found" apart from a real batch by checking whether ID is still zero, as
        ' GetFML_MasterBatch does before loading its sub-level flags.
        Dim typFML_MasterBatch As New cls_FML_MasterBatch
        Try
            ' DatasetIsEmpty gives a three-way answer: Error is reported, True (no rows) is
            ' silently accepted and leaves every property at its default, and only False reads the
            ' row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    ' lRow selects which row of the first table to read, defaulting to the first;
                    ' a row index past the end throws before any property is set and the catch
                    ' returns the still-empty object.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Columns read without an IsDBNull test must hold values in the row; a
                        ' null there makes the assignment throw, the catch reports it, and the
                        ' object keeps the fields already set above with the rest left at their
                        ' defaults.
                        typFML_MasterBatch.ID = .Item("ID")
                        typFML_MasterBatch.BatchNumber = .Item("BatchNumber").ToString
                        typFML_MasterBatch.SalesOrderLineID = .Item("SalesOrderLineID")
                        typFML_MasterBatch.ProductID = .Item("ProductID")
                        typFML_MasterBatch.FormulaID = .Item("FormulaID")
                        typFML_MasterBatch.FMWorkCentreID = .Item("FMWorkCentreID")
                        ' The four date columns are tested for DBNull so a missing date leaves the
                        ' property at its default instead of failing the whole read.
                        If Not IsDBNull(.Item("ScheduleStartDate")) Then
                            typFML_MasterBatch.ScheduleStartDate = .Item("ScheduleStartDate")
                        End If
                        If Not IsDBNull(.Item("ScheduleDueDate")) Then
                            typFML_MasterBatch.ScheduleDueDate = .Item("ScheduleDueDate")
                        End If
                        typFML_MasterBatch.Quantity = .Item("Quantity")
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typFML_MasterBatch.LastUpdated = .Item("LastUpdated")
                        End If
                        typFML_MasterBatch.ProcedureID = .Item("ProcedureID")
                        ' ToString turns a DBNull into an empty string, which keeps Notes (and
                        ' BatchNumber above) non-Nothing so later Trim and concatenation calls on
                        ' them work.
                        typFML_MasterBatch.Notes = .Item("Notes").ToString
                        typFML_MasterBatch.UOMID = .Item("UOMID")
                        typFML_MasterBatch.StatusID = .Item("StatusID")
                        typFML_MasterBatch.EnteredByID = .Item("EnteredByID")
                        If Not IsDBNull(.Item("EnteredDate")) Then
                            typFML_MasterBatch.EnteredDate = .Item("EnteredDate")
                        End If
                        typFML_MasterBatch.LastUserID = .Item("LastUserID")
                        typFML_MasterBatch.TopMostMasterBatchID = .Item("TopMostMasterBatchID")
                        typFML_MasterBatch.DoNotSchedule = .Item("DoNotSchedule")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_MasterBatch
    End Function


    ''' <summary>
    ''' Runs a complete transaction of its own: append regeneration notes, update the master row,
    ''' rebuild or regenerate its batch cards, then commit. Any failure rolls everything back; a
    ''' deadlock may cause the whole method to be rerun with iRetryNumber raised by one, otherwise
    ''' the connector's error is reported and cleared.
    ''' </summary>
    Public Shared Function UpdateFML_MasterBatch( _
        typFML_MasterBatch As cls_FML_MasterBatch, _
        ByVal lstUseFormWorkCentres As List(Of cls_FML_FMWorkCentre), _
        ByVal lTopMostMasterBatchID As Long, _
        ByVal typConnection As clsConnectionVars, _
        Optional ByRef prgProgress As ProgressBar = Nothing, _
        Optional ByRef lblProgress As Label = Nothing, _
        Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing, _
        Optional ByVal iRetryNumber As Integer = 0) As Boolean

        ' Starts False so that a failed step, or an exception caught below, falls through to a
        ' False return.
        Dim bPassedEdits As Boolean = False
        Try
            Dim strSQL As String = ""
            ' When a transaction cannot be opened nothing has been written, so the method returns
            ' at once without reporting anything itself.
            If Not typConnection.dbcConnector.BeginTransaction Then
                Return False
            End If

            'Update any notes
            AddRegenerateMasterBatchNotes(typFML_MasterBatch, typConnection)

            ' The notes must be appended before this SQL is built, otherwise the regeneration note
            ' would not be part of the UPDATE statement.
            strSQL = GetSQL_Update_FML_MasterBatch(typFML_MasterBatch, typConnection)
            bPassedEdits = typConnection.dbcConnector.ExecTransaction(strSQL)

            'update the batches
            If bPassedEdits Then
                ' bFromUpdate is True here, which lets SaveBatches choose between regenerating
                ' children with completions and cancelling and recreating the existing cards; no
                ' list of extra master batch IDs is collected on this path.
                bPassedEdits = SaveBatches(typFML_MasterBatch, True, lstUseFormWorkCentres, lTopMostMasterBatchID, typConnection, Nothing, prgProgress, lblProgress, lstNewBCQty)
            End If

            If bPassedEdits Then
                ' The commit result becomes the return value, so a failed commit is treated like
                ' any other failed step and falls into the rollback below.
                bPassedEdits = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bPassedEdits Then
                ' The rollback happens before the error is inspected, so a retry starts from a
                ' clean state and opens a new transaction when the method is called again.
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    ' Only deadlocks are retried; whether another attempt is allowed for this
                    ' iRetryNumber is decided by ShouldRetryDeadlock.
                    If clsCommonFunctions.IsDeadlock(typConnection.dbcConnector.GetErrorException, typConnection) Then
                        If clsCommonFunctions.ShouldRetryDeadlock(typConnection.dbcConnector, iRetryNumber, typConnection) Then
                            ' The retry receives the same in-memory master batch and lists, so any
                            ' changes the failed attempt made to that object are carried into the
                            ' next attempt.
                            Return UpdateFML_MasterBatch( _
                                typFML_MasterBatch, lstUseFormWorkCentres, lTopMostMasterBatchID, _
                                typConnection, prgProgress, lblProgress, lstNewBCQty, iRetryNumber + 1)
                        Else
                            ' When the retry limit is reached the method returns False without
                            ' calling Err_Handler here.
                            Return False
                        End If
                    Else
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        ' Clearing the stored exception stops a later check on the same connector
                        ' from seeing this failure again.
                        typConnection.dbcConnector.ClearErrorException()
                    End If
                End If
            End If
        Catch ex As Exception
            ' An unexpected exception also rolls back, so no partial master or batch card changes
            ' survive it.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bPassedEdits
    End Function

    ''' <summary>
    ''' This method adds a string to the end of the notes if the Clac  MB qty does not match the qty after regen of batches 
    ''' </summary>
    ''' <param name="typFML_MasterBatch"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Private Shared Sub AddRegenerateMasterBatchNotes(ByVal typFML_MasterBatch As cls_FML_MasterBatch, typConnection As clsConnectionVars)
        ' Only a batch whose children already have completions gets a note, and only when the
        ' quantity has moved from the loaded value. Example: _OrigQuantity 500 and Quantity 450
        ' append "Regenerated batch Quantity from 500 to 450", placed on a new line when Notes
        ' already holds non-blank text.
        Try
            ' _ChildHasAnyCompletions and _OrigQuantity are filled by SetSubLevelFlags when the
            ' batch is loaded, so for an object built in memory both keep their defaults and no
            ' note is added.
            If typFML_MasterBatch._ChildHasAnyCompletions Then
                If typFML_MasterBatch.Quantity <> typFML_MasterBatch._OrigQuantity Then
                    Dim sNotes As String = ""
                    sNotes = "Regenerated batch Quantity from " & typFML_MasterBatch._OrigQuantity & " to " & typFML_MasterBatch.Quantity
                    If typFML_MasterBatch.Notes.Trim.Length > 0 Then
                        sNotes = vbNewLine & sNotes
                    End If
                    typFML_MasterBatch.Notes &= sNotes
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Get dictionary of all Formulae WorkCentres for this master batch
    ''' </summary>
    ''' <param name="typFML_MasterBatch"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetMBFormulaWorkCentres(ByVal typFML_MasterBatch As cls_FML_MasterBatch, ByVal typConnection As clsConnectionVars) As SortedDictionary(Of Long, cls_FML_FMWorkCentre)
        ' The SortedDictionary keeps the work centres ordered by FormulaID, and the first batch
        ' line met for each formula decides which work centre is stored for it.
        Dim colFMWorkCentres As New SortedDictionary(Of Long, cls_FML_FMWorkCentre)
        Try

            ' The loop relies on BatchLines being set; an unset array makes this line throw and
            ' the catch returns an empty dictionary.
            Dim lNumLines As Integer = typFML_MasterBatch.BatchLines.Length
            ' One entry a formula, keyed by FormulaID: the work centre of its first card, or the
            ' formula's default one when the card names none.
            For iLine As Integer = 0 To lNumLines - 1
                With typFML_MasterBatch.BatchLines(iLine)
                    If Not colFMWorkCentres.ContainsKey(.FormulaID) Then
                        Dim lFMWorkCentreID As Long = .FMWorkCentreID
                        If lFMWorkCentreID = 0 Then lFMWorkCentreID = clsFMWorkCentre.GetFMWorkCentreID(.FormulaID, typConnection)
                        colFMWorkCentres.Add(.FormulaID, clsFMWorkCentre.GetFML_FMWorkCentre(lFMWorkCentreID, typConnection, True))
                    End If
                End With
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' On an exception part way through, the entries added so far are still returned.
        Return colFMWorkCentres
    End Function


    ''' <summary>
    ''' Checks the batch cards in a master batch for capacity errors
    ''' </summary>
    ''' <param name="typFML_MasterBatch"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CapacityCheckForNewMaster( _
        ByVal typFML_MasterBatch As cls_FML_MasterBatch, _
        ByVal lstMBFormWorkCentres As List(Of cls_FML_FMWorkCentre), _
        ByVal typConnection As clsConnectionVars, _
        Optional ByRef decNewMasterBatchQTY As Decimal = 0, _
        Optional ByVal iNumBatches As Integer = 1, _
        Optional ByRef lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing) As Boolean

        ' Starts True so a batch with no capacity breaches passes. With breaches it becomes False,
        ' and only the per-product prompt branch below can turn it back to True.
        Dim bPassedEdits As Boolean = True
        Try
            Dim lstCapBreaches As New List(Of clsBatchCard.clsCapacityBreach)
            Dim bReturn As Boolean = True
            ' Reads the BATCH_CARD default values group, from which the SAME_SIZED_BATCHES setting
            ' decides how many cards are checked.
            Dim clsDefaults As New clsDefaultValueVar(typConnection, "BATCH_CARD")
            ' When the setting equals the Yes parameter ID every card is taken to be identical, so
            ' only BatchLines(0) is checked and at least one batch line must exist.
            If Val(clsDefaults.GetValue("SAME_SIZED_BATCHES", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
                'If they are all the same just use the first batchcard object as a base to check capacity
                clsBatchCard.CheckCapacityAllBatchCards(typFML_MasterBatch.BatchLines(0), lstCapBreaches, lstMBFormWorkCentres, typConnection)
            Else
                'Add to overall list of capacity breaches for this masterbatch - this includes mainbatch and all subbatches
                'If any batch is out of bounds then no changes are made to the masterbatch
                For i As Integer = 0 To typFML_MasterBatch.BatchLines.Length - 1 'Iterate through each batchcard in the masterbatch
                    ' CheckCapacityAllBatchCards appends its breaches to lstCapBreaches, so the
                    ' list ends up holding the breaches of every card and of their sub-levels
                    ' together.
                    clsBatchCard.CheckCapacityAllBatchCards(typFML_MasterBatch.BatchLines(i), lstCapBreaches, lstMBFormWorkCentres, typConnection)
                Next
            End If
            ' bMultiple marks that at least one breach is for the master batch's own product
            ' rather than only for products lower in the structure; that choice decides which of
            ' the two prompt styles follows.
            Dim bMultiple As Boolean = False
            For Each item As clsBatchCard.clsCapacityBreach In lstCapBreaches
                If item.ProductID = typFML_MasterBatch.ProductID Then
                    bMultiple = True
                End If
            Next

            If lstCapBreaches.Count > 0 Then
                Dim sCapErrors As String = ""
                Dim decNewQTY As Decimal = 0
                ' In the own-product branch the method returns False whatever the user answers; a
                ' Yes is reported only through decNewMasterBatchQTY, which the caller must read.
                bPassedEdits = False
                If bMultiple Then
                    ' The master batch's unit of measure description is looked up once and used in
                    ' every message line of this branch.
                    Dim strUOM As String = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.ID, typFML_MasterBatch.UOMID, SearchParam_SortByTypes.Description)
                    For i = 0 To lstCapBreaches.Count - 1 'Iterate through each batchcard in the masterbatch
                        If sCapErrors <> "" Then
                            sCapErrors &= vbNewLine
                        End If
                        sCapErrors &= lstCapBreaches(i).ErrorMessage & vbNewLine
                        ' decNewQTY is overwritten on each breach, so the quantity offered in the
                        ' end comes from the last breach in the list.
                        decNewQTY = lstCapBreaches(i).BatchScaledQty
                        If lstCapBreaches(i).BatchMultiplier = 1 Then 'No subbatches
                            ' With no sub-batches the suggested total is the scaled batch quantity
                            ' times the number of batches. Example: BatchScaledQty 250 and
                            ' iNumBatches 4 show a suggestion of 1000.
                            sCapErrors &= vbNewLine & typConnection.chlHandler.GetMLMessage("clsMasterBatch_7", {typConnection.mlpProcessor.FormatNumber(Decimal.Multiply(decNewQTY, iNumBatches), "Round_3"), strUOM}) & vbNewLine
                        Else
                            ' With sub-batches the per-batch quantity is the scaled quantity times
                            ' the multiplier. Example: 250 with a multiplier of 3 gives 750 per
                            ' batch, and with iNumBatches 4 the message shows 3000.
                            decNewQTY = Decimal.Multiply(lstCapBreaches(i).BatchScaledQty, lstCapBreaches(i).BatchMultiplier)
                            sCapErrors &= vbNewLine & typConnection.chlHandler.GetMLMessage("clsMasterBatch_8", {typConnection.mlpProcessor.FormatNumber(lstCapBreaches(i).BatchScaledQty, "Round_3"), strUOM}) & vbNewLine
                            sCapErrors &= typConnection.chlHandler.GetMLMessage("clsMasterBatch_7", {typConnection.mlpProcessor.FormatNumber(Decimal.Multiply(decNewQTY, iNumBatches), "Round_3"), strUOM}) & vbNewLine
                        End If
                    Next i
                    sCapErrors &= vbNewLine & typConnection.chlHandler.GetMLMessage("clsMasterBatch_9")
                    Dim msgRes As MsgBoxResult = typConnection.chlHandler.Msg_Handler(sCapErrors, MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
                    If msgRes = MsgBoxResult.Yes Then
                        ' On Yes the new master quantity is the last breach's quantity times
                        ' iNumBatches; any other answer leaves decNewMasterBatchQTY unchanged.
                        decNewMasterBatchQTY = Decimal.Multiply(decNewQTY, iNumBatches) 'return new master quantity in passed in variable
                    End If
                Else
                    Dim strUOM As String = ""
                    ' lstNewBCQty is ByRef, so a new list replaces whatever the caller passed in
                    ' and is filled with one forced quantity per breach answered.
                    lstNewBCQty = New List(Of clsBatchCard.clsForceBatchQty)
                    lstNewBCQty.Clear()
                    For i = 0 To lstCapBreaches.Count - 1 'Iterate through each batchcard in the masterbatch
                        Dim iTotalBatchCards As Integer
                        Dim dHigher As Decimal
                        Dim dLower As Decimal
                        ' Here the unit of measure comes from each breach's own product, since
                        ' these breaches can belong to different products lower in the structure.
                        strUOM = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.ID, lstCapBreaches(i).ProductUOMID, SearchParam_SortByTypes.Description)
                        Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, lstCapBreaches(i).ProductID, False, True)
                        If sCapErrors <> "" Then
                            sCapErrors &= vbNewLine
                        End If
                        sCapErrors &= lstCapBreaches(i).ErrorMessage & vbNewLine
                        decNewQTY = lstCapBreaches(i).ScaledQty
                        If lstCapBreaches(i).BatchMultiplier = 1 Then 'No subbatches
                            sCapErrors &= vbNewLine & typConnection.chlHandler.GetMLMessage("clsMasterBatch_7", {typConnection.mlpProcessor.FormatNumber(Decimal.Multiply(decNewQTY, iNumBatches), "Round_3"), strUOM}) & vbNewLine
                            ' iTotalBatchCards is the number of cards the product needs over all
                            ' master batches, and the two offered quantities are that many and one
                            ' fewer whole scaled quantities. Example: ScaledQty 120, iNumBatches
                            ' 2, BatchMultiplier 3 give 6 cards, a higher total of 720 and a lower
                            ' total of 600.
                            iTotalBatchCards = CInt(iNumBatches * lstCapBreaches(i).BatchMultiplier)
                            dHigher = lstCapBreaches(i).ScaledQty * iTotalBatchCards
                            ' With one batch and a multiplier of 1 the lower option works out to
                            ' zero.
                            dLower = lstCapBreaches(i).ScaledQty * (iTotalBatchCards - 1) '1 less than total batchcards
                        Else
                            ' With sub-batches the message also lists both totals before the final
                            ' question, while the multiplier-1 case shows only the single
                            ' suggested quantity.
                            decNewQTY = Decimal.Multiply(lstCapBreaches(i).ScaledQty, lstCapBreaches(i).BatchMultiplier)
                            sCapErrors &= vbNewLine & typConnection.chlHandler.GetMLMessage("clsMasterBatch_12", {typProduct.Code, typConnection.mlpProcessor.FormatNumber(lstCapBreaches(i).ScaledQty, "Round_3"), strUOM}) & vbNewLine
                            iTotalBatchCards = CInt(iNumBatches * lstCapBreaches(i).BatchMultiplier)
                            dHigher = lstCapBreaches(i).ScaledQty * iTotalBatchCards
                            dLower = lstCapBreaches(i).ScaledQty * (iTotalBatchCards - 1) '1 less than total batchcards
                            sCapErrors &= typConnection.chlHandler.GetMLMessage("clsMasterBatch_11", {typConnection.mlpProcessor.FormatNumber(dHigher, "Round_3"), strUOM}) & vbNewLine
                            sCapErrors &= typConnection.chlHandler.GetMLMessage("clsMasterBatch_10", {typConnection.mlpProcessor.FormatNumber(dLower, "Round_3"), strUOM}) & vbNewLine
                        End If
                        ' The closing question names the product code and offers the higher and
                        ' the lower total, which the answer below chooses between.
                        sCapErrors &= vbNewLine & typConnection.chlHandler.GetMLMessage("clsMasterBatch_13", {typProduct.Code, typConnection.mlpProcessor.FormatNumber(dHigher, "Round_3"), typConnection.mlpProcessor.FormatNumber(dLower, "Round_3"), strUOM})
                        Dim msgRes As MsgBoxResult = typConnection.chlHandler.Msg_Handler(sCapErrors, MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question)
                        ' Yes forces the product to the higher total, one card more than the lower
                        ' option, and marks the check as passed.
                        If msgRes = MsgBoxResult.Yes Then
                            Dim newQTY As New clsBatchCard.clsForceBatchQty
                            newQTY.ProductID = lstCapBreaches(i).ProductID
                            newQTY.NewQTY = dHigher
                            lstNewBCQty.Add(newQTY)
                            bPassedEdits = True
                        ElseIf msgRes = MsgBoxResult.No Then
                            Dim newQTY As New clsBatchCard.clsForceBatchQty
                            newQTY.ProductID = lstCapBreaches(i).ProductID
                            newQTY.NewQTY = dLower
                            lstNewBCQty.Add(newQTY)
                            bPassedEdits = True
                        Else
                            ' Any other answer abandons the whole check: forced quantities
                            ' gathered for earlier breaches are discarded and no further breaches
                            ' are asked about.
                            bPassedEdits = False
                            lstNewBCQty.Clear()
                            Exit For
                        End If
                    Next i
                End If


            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bPassedEdits
    End Function

    ''' <summary>
    ''' Inserts a master batch and its batch cards. With bWithinTxn False it opens, commits or rolls
    ''' back its own transaction and retries deadlocks; with True the caller's transaction is used,
    ''' and commit, rollback and retry are left to the caller except in the exception path. When
    ''' bThisIsTheTopMostMB is True the new row's own ID becomes the topmost ID passed to its cards;
    ''' otherwise lTopMostMasterBatchID is stored.
    ''' </summary>
    Public Shared Function InsertFML_MasterBatch( _
            ByVal typFML_MasterBatch As cls_FML_MasterBatch, _
            ByVal lstUseFormWorkCentres As List(Of cls_FML_FMWorkCentre), _
            ByVal typConnection As clsConnectionVars, _
            Optional ByVal bWithinTxn As Boolean = False, _
            Optional ByRef lstExtraMasterBatchIDs As List(Of Long) = Nothing, _
            Optional lTopMostMasterBatchID As Long = 0, _
            Optional bThisIsTheTopMostMB As Boolean = False, _
            Optional ByRef prgProgress As ProgressBar = Nothing, _
            Optional ByRef lblProgress As Label = Nothing, _
            Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing, _
            Optional iRetryNumber As Integer = 0) As Boolean

        Dim bPassedEdits As Boolean = False
        Try
            Dim strSQL As String = ""
            ' Child master batches created during regeneration pass True here so their rows join
            ' the transaction already opened by the top-level save.
            If Not bWithinTxn Then 'If we are in an exististing transaction and just calling this
                If Not typConnection.dbcConnector.BeginTransaction Then
                    Return False
                End If
            End If
            If Not bThisIsTheTopMostMB Then
                ' A child master batch takes the topmost ID supplied by its caller; the topmost
                ' one cannot know its own ID until after the insert.
                typFML_MasterBatch.TopMostMasterBatchID = lTopMostMasterBatchID
            End If
            strSQL = "DECLARE @BatchNumber AS NVarchar(20) "
            ' The batch number is not generated in .NET: GenerateNumber returns an SQL expression
            ' that the server evaluates into @BatchNumber, and GetSQL_Insert_FML_MasterBatch
            ' refers to that variable, so its SQL only runs when preceded by this declaration.
            strSQL &= " SET @BatchNumber = (" & clsCommonFunctions.GenerateNumber(typConnection, "MASTER_BATCH", "", "", False, "", 0, False) & ")"
            strSQL &= GetSQL_Insert_FML_MasterBatch(typFML_MasterBatch, typConnection)
            bPassedEdits = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bPassedEdits Then
                ' Identity is read straight after the insert and before any batch card is
                ' inserted, so it is the new master batch's ID; SaveBatches stamps that ID on
                ' every batch line.
                typFML_MasterBatch.ID = typConnection.dbcConnector.Identity
                If bThisIsTheTopMostMB Then
                    ' The in-memory object and the local topmost ID are both set, so the cards
                    ' inserted by SaveBatches receive this master batch as their topmost.
                    typFML_MasterBatch.TopMostMasterBatchID = typFML_MasterBatch.ID
                    lTopMostMasterBatchID = typFML_MasterBatch.ID
                End If
            End If
            If bPassedEdits Then
                ' bFromUpdate is False, so SaveBatches only inserts the cards in BatchLines and
                ' never cancels or regenerates existing ones.
                bPassedEdits = SaveBatches(typFML_MasterBatch, False, lstUseFormWorkCentres, lTopMostMasterBatchID, typConnection, lstExtraMasterBatchIDs, prgProgress, lblProgress, lstNewBCQty)
            End If
            'Get the batchNumber, used in the calling method
            If bPassedEdits Then
                ' The batch number was produced by the server, so it is read back to fill
                ' BatchNumber for the caller.
                Dim dstBatchNum As DataSet = typConnection.dbcConnector.GetDataSet(
                    "SELECT BatchNumber FROM FML_MasterBatch WHERE ID = " & typFML_MasterBatch.ID)
                ' An empty result leaves BatchNumber as it was and does not fail the insert; only
                ' a query error does.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dstBatchNum)
                    Case TrueFalseErrorType.False
                        typFML_MasterBatch.BatchNumber = dstBatchNum.Tables(0).Rows(0)("BatchNumber").ToString
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        bPassedEdits = False
                End Select
            End If
            
            'Commit if we want to (i.e. not being called within a larger txn)
            If Not bWithinTxn Then
                If bPassedEdits Then
                    ' Commit happens only when this call opened the transaction, so a nested
                    ' insert never ends its caller's transaction through this path.
                    bPassedEdits = typConnection.dbcConnector.CommitTransaction
                End If
                If Not bPassedEdits Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        If clsCommonFunctions.IsDeadlock(typConnection.dbcConnector.GetErrorException, typConnection) Then
                            If clsCommonFunctions.ShouldRetryDeadlock(typConnection.dbcConnector, iRetryNumber, typConnection) Then
                                ' The retry is only reachable when this call owns the transaction,
                                ' and it passes the same object, lists and topmost settings with
                                ' iRetryNumber raised by one.
                                Return InsertFML_MasterBatch(typFML_MasterBatch, lstUseFormWorkCentres, typConnection, bWithinTxn,
                                                             lstExtraMasterBatchIDs, lTopMostMasterBatchID, bThisIsTheTopMostMB,
                                                             prgProgress, lblProgress, lstNewBCQty, iRetryNumber + 1)
                            Else
                                Return False
                            End If
                        Else
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            typConnection.dbcConnector.ClearErrorException()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' The rollback here runs whatever bWithinTxn says, so an exception also ends a
            ' transaction the caller opened.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bPassedEdits
    End Function

    ''' <summary>
    ''' Writes the batch cards of a master batch that is already saved. An update of a batch whose
    ''' children have completions is handed to UpdateChildBatchCards for regeneration; any other
    ''' update first cancels every live card of the master; after that each BatchLines entry is
    ''' inserted in order, stopping at the first failure. Progress controls, when given, are hidden
    ''' on every way out.
    ''' </summary>
    Private Shared Function SaveBatches(ByVal typFML_MasterBatch As cls_FML_MasterBatch, _
                                        ByVal bFromUpdate As Boolean, _
                                        ByVal lstUseFormWorkCentres As List(Of cls_FML_FMWorkCentre), _
                                        ByVal lTopMostMasterBatchID As Long, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByRef lstExtraMasterBatchIDs As List(Of Long) = Nothing, _
                                        Optional ByRef prgProgress As ProgressBar = Nothing, _
                                        Optional ByRef lblProgress As Label = Nothing, _
                                        Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing) As Boolean
        Dim bPassedEdits As Boolean = True

        Try
            Dim lTopBatchCardID As Long


            'Do an update of changes to topmost batchcard and then manage masterbatch regenaration from within it
            If bFromUpdate And typFML_MasterBatch._ChildHasAnyCompletions Then
                'delete all existing child batch cards that have not started any work (if it can be cancelled)
                bPassedEdits = UpdateChildBatchCards(typFML_MasterBatch, lstUseFormWorkCentres, lTopMostMasterBatchID, typFML_MasterBatch._IsForecast, typConnection, lstExtraMasterBatchIDs, prgProgress, lblProgress, lstNewBCQty)
                If bPassedEdits Then 'set original Qty and notes if passed edits
                    ' After success the current quantity and notes become the new baseline, so a
                    ' later save compares against them.
                    typFML_MasterBatch._OrigQuantity = typFML_MasterBatch.Quantity
                    typFML_MasterBatch._OrigNotes = typFML_MasterBatch.Notes
                Else
                    ' After failure the in-memory quantity and notes are put back to the loaded
                    ' values, so the caller's object again matches the rows the rollback restores.
                    typFML_MasterBatch.Quantity = typFML_MasterBatch._OrigQuantity
                    typFML_MasterBatch.Notes = typFML_MasterBatch._OrigNotes
                End If
                ' Returning here skips the cancel-and-recreate steps below, which would otherwise
                ' cancel cards that already carry completions.
                Return bPassedEdits
            End If

            'could be called from update when no work has been done yet or it is street new master batch insert
            If bFromUpdate Then
                Dim strSQL As String = ""
                ' Every card of this master that is not already cancelled is cancelled one by one,
                ' and all of BatchLines is then inserted fresh below.
                strSQL = "SELECT ID FROM FML_BatchCard WHERE MasterBatchID = " & typFML_MasterBatch.ID
                strSQL &= " AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ReturnTypes.ID)
                Dim dstLines As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dstLines)
                    Case TrueFalseErrorType.True
                    Case TrueFalseErrorType.False
                        For iCount As Integer = 0 To dstLines.Tables(0).Rows.Count - 1
                            If Not lblProgress Is Nothing Then
                                lblProgress.Visible = True
                                lblProgress.Text = "Cleaning up batches..."
                                lblProgress.Invalidate()
                                lblProgress.Update()
                            End If
                            ' The first cancellation that fails ends SaveBatches with False,
                            ' leaving the caller to roll back the cancellations already made.
                            bPassedEdits = clsBatchCard.CancelBatchCard(dstLines.Tables(0).Rows(iCount)("ID"), True, typConnection, True, typFML_MasterBatch.ID, prgProgress, lblProgress, False)
                            If Not bPassedEdits Then
                                Return False
                            End If
                        Next iCount
                    Case TrueFalseErrorType.Error
                        ' A failed query is reported but bPassedEdits stays True, so the insert of
                        ' the batch lines still goes ahead.
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select
            End If

            If Not prgProgress Is Nothing Then
                ' Maximum is set before Value is reset, and the bar then advances once per batch
                ' line in the loop.
                prgProgress.Maximum = typFML_MasterBatch.BatchLines.Length
                prgProgress.Value = 0
                prgProgress.Minimum = 0
                prgProgress.Visible = True
                If Not lblProgress Is Nothing Then
                    lblProgress.Visible = True
                    lblProgress.Text = "Creating batches..."
                    lblProgress.Invalidate()
                    lblProgress.Update()
                End If
            End If

            Dim bFirstLine As Boolean = False
            For iCount As Integer = 0 To typFML_MasterBatch.BatchLines.Length - 1 'Iterate through each batchcard in the masterbatch
                ' Every line is attached to this master's ID, which for a new master was taken
                ' from Identity just before SaveBatches was called.
                typFML_MasterBatch.BatchLines(iCount).MasterBatchID = typFML_MasterBatch.ID
                If iCount = 0 And typFML_MasterBatch.ID = lTopMostMasterBatchID Then '1st line is the topmost so we will deduct wastage
                    bFirstLine = True
                Else
                    bFirstLine = False
                End If
                ' Each card carries the topmost master batch ID so its own sub-batch creation can
                ' point any child master batches at the same topmost.
                typFML_MasterBatch.BatchLines(iCount)._TopMostMasterBatchID = lTopMostMasterBatchID
                ' lTopBatchCardID is zero for the first card and, on the topmost master, holds the
                ' first card's ID for every later card; on other masters it stays zero. The fifth
                ' argument tells InsertFML_BatchCard whether this master hangs under a parent
                ' batch card.
                bPassedEdits = clsBatchCard.InsertFML_BatchCard(typFML_MasterBatch.BatchLines(iCount), lstUseFormWorkCentres, typConnection, True, (typFML_MasterBatch._ParentBatchCardID > 0L), lstExtraMasterBatchIDs, lTopBatchCardID, bFirstLine, prgProgress, lblProgress, lstNewBCQty, 0)
                If iCount = 0 And typFML_MasterBatch.ID = lTopMostMasterBatchID Then 'First line is the topmost so store subbatch id so others can use it
                    ' The ID read here was assigned during InsertFML_BatchCard, so it is only
                    ' valid after that call returns.
                    lTopBatchCardID = typFML_MasterBatch.BatchLines(iCount).ID
                End If
                ' The bar is moved only when there is more than one line, and reaches the line
                ' count minus one by the last card.
                If Not prgProgress Is Nothing AndAlso typFML_MasterBatch.BatchLines.Length > 1 Then
                    prgProgress.Maximum = typFML_MasterBatch.BatchLines.Length
                    prgProgress.Value = iCount
                    prgProgress.Invalidate()
                    prgProgress.Update()
                End If
                If bPassedEdits = False Then
                    ' Cards inserted before the failure stay in the open transaction; the caller's
                    ' rollback removes them.
                    Exit For
                End If
            Next iCount
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bPassedEdits = False
        Finally
            ' The Finally block also runs after the early returns above, so the progress controls
            ' never stay visible once SaveBatches returns.
            If Not prgProgress Is Nothing Then
                prgProgress.Visible = False
            End If
            If Not lblProgress Is Nothing Then
                lblProgress.Visible = False
            End If
        End Try
        Return bPassedEdits
    End Function

    ''' <summary>
    ''' Regenerates the cards of a master batch that already has completions. Each line is kept or
    ''' re-quantified according to its status and stock position, the line quantities are totalled,
    ''' new cards are added until the total reaches the master quantity, and if the total ends up
    ''' different the master quantity is rewritten to match. All writes use the caller's
    ''' transaction.
    ''' </summary>
    Public Shared Function UpdateChildBatchCards(typMasterBatch As cls_FML_MasterBatch, _
                                                ByVal lstUseFormWorkCentres As List(Of cls_FML_FMWorkCentre), _
                                                ByVal lTopMostMasterBatchID As Long, _
                                                ByVal bIsForecast As Boolean, _
                                                ByVal typConnection As clsConnectionVars, _
                                                Optional ByRef lstExtraMasterBatchIDs As List(Of Long) = Nothing, _
                                                Optional ByRef prgProgress As ProgressBar = Nothing, _
                                                Optional ByRef lblProgress As Label = Nothing, _
                                                Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing) As Boolean
        Dim bPassedEdits As Boolean = True
        Try
            Dim strSQL As String = ""
            'Loop though each child batch and decide if they can be deleted
            'then recreate based on new quantieis

            Dim typBC As New cls_FML_BatchCard
            Dim bCanDelete As Boolean
            ' Running total of the quantities of every line, whether kept or changed, together
            ' with any new cards added below; it is compared with the master quantity at two
            ' decimal places.
            Dim lowLevelBatchCardQtyTotal As Decimal = 0
            'First update the existing toplevel batchcards quantities
            'then call the sub batch qty update to adjust for the main, but dont call the toplevel update which will create its own subbatches from it (which may mess up our figures)
            If Not prgProgress Is Nothing Then
                prgProgress.Maximum = typMasterBatch.BatchLines.Length
                prgProgress.Value = 0
                prgProgress.Minimum = 0
                prgProgress.Visible = True
                If Not lblProgress Is Nothing Then
                    lblProgress.Visible = True
                    lblProgress.Text = "Updating batches..."
                    lblProgress.Invalidate()
                    lblProgress.Update()
                End If
            End If
            For Each batchline In typMasterBatch.BatchLines
                typBC = batchline
                Dim isProductMadeByGroup As Boolean = False
                If typBC._ProductGroupID = 0 Then
                    ' A missing product group is looked up so the PRODUCT_GROUP flags below can be
                    ' read.
                    typBC._ProductGroupID = clsProduct.GetProductGroupID(typBC.ProductID, typConnection)
                End If
                bCanDelete = False
                ' The product counts as made by group when either FlagField1 or FlagField3 of its
                ' product group parameter is 1.
                isProductMadeByGroup = Val(clsParamVar.GetValue(typConnection, "PRODUCT_GROUP", ReturnTypes.ID, typBC._ProductGroupID, ReturnTypes.FlagField1, False, False)) = 1
                If isProductMadeByGroup = False Then
                    isProductMadeByGroup = Val(clsParamVar.GetValue(typConnection, "PRODUCT_GROUP", ReturnTypes.ID, typBC._ProductGroupID, ReturnTypes.FlagField3, False, False)) = 1
                End If

                ' Confirmed and completed cards are never changed and cancelled cards always can
                ' be. Any other status can be changed when the product is made by group, or
                ' otherwise only when no stock has been issued to it.
                Select Case clsParamVar.GetEnum(typConnection, "BATCH_CARD_STATUS", typBC.StatusID, ReturnTypes.ID, False)
                    Case eBatchCardStatus.Confirmed, eBatchCardStatus.Completed
                        bCanDelete = False
                    Case eBatchCardStatus.Cancelled
                        bCanDelete = True
                    Case Else
                        If isProductMadeByGroup = True Then
                            bCanDelete = True
                        Else 'Working Stock just cancel if not issued
                            Select Case clsBatchCard.HasBatchCardHadStockIssued(typBC.ID, typConnection) 'We need to check if any stock has been issued and not returned before we cancel the batch, this needs to be done later on as the wastage needs to be brought back in after the bc is cancelled
                                Case TrueFalseErrorType.True
                                    'StockIssued
                                Case TrueFalseErrorType.False
                                    bCanDelete = True
                                Case TrueFalseErrorType.Error
                                    ' A failed stock check aborts the whole regeneration with
                                    ' False.
                                    Return False
                            End Select
                        End If

                End Select

                If Not prgProgress Is Nothing Then
                    prgProgress.Increment(1)
                    prgProgress.Invalidate()
                    prgProgress.Update()
                End If
                If bCanDelete Then
                    ' A changeable card is saved with the quantity it carries in BatchLines;
                    ' UpdateTopLevelBatchCard works on a freshly loaded copy, so typBC itself
                    ' keeps that quantity for the total below.
                    bPassedEdits = UpdateTopLevelBatchCard(typBC, lstUseFormWorkCentres, lTopMostMasterBatchID, typConnection, lstExtraMasterBatchIDs, prgProgress, lblProgress, lstNewBCQty)
                    If Not bPassedEdits Then
                        ' Exit Function returns the False in bPassedEdits and still runs the
                        ' Finally block that hides the progress controls.
                        Exit Function
                    End If
                End If
                ' Kept and changed cards both count towards the total. Example: master quantity
                ' 1000 with a confirmed card of 400 and a changeable card of 300 gives a total of
                ' 700, leaving 300 to be covered by new cards.
                lowLevelBatchCardQtyTotal += typBC.Quantity
            Next
            'Now get wastage and loop until we are up to the masterbatch quantity
            Dim dvWastage As New DataView
            ' Wastage lines are only read when new cards will be needed, and are passed on to
            ' UpdateChildBatchCard.
            If lowLevelBatchCardQtyTotal < typMasterBatch.Quantity Then
                dvWastage = clsFML_Wastage.GetFML_WastageLinesForFormula_Cached(typMasterBatch.FormulaID, typConnection)
            End If
            ' Both sides are rounded to two decimals, so a total of 999.996 counts as reaching
            ' 1000.00 and no card is added for the fraction.
            Do While gcmlFunction.RoundNumber(lowLevelBatchCardQtyTotal, 2) < gcmlFunction.RoundNumber(typMasterBatch.Quantity, 2)
                ' The last batch line's object is reused as the template: a zero ID makes
                ' UpdateChildBatchCard insert a new card for the shortfall, with nothing completed
                ' and a forecast or entered status that follows the master.
                typBC.Quantity = typMasterBatch.Quantity - lowLevelBatchCardQtyTotal
                typBC.QtyCompleted = 0
                typBC.ID = 0
                If typMasterBatch._IsForecast Then
                    typBC.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection, ReturnTypes.ID)
                Else
                    typBC.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection, ReturnTypes.ID)
                End If
                ' Master batch creation is not allowed here, so a shortfall above capacity becomes
                ' a single card of one batch's size and the loop repeats. Example: a shortfall of
                ' 300 with a maximum of 100 gives a card of 300/3 = 100, then 200/2 = 100, then
                ' 100.
                bPassedEdits = UpdateChildBatchCard(typBC, typBC._CreateSubBatches, dvWastage, lstUseFormWorkCentres, False, bIsForecast, typConnection, lstExtraMasterBatchIDs, lTopMostMasterBatchID, 0, prgProgress, lblProgress, lstNewBCQty)
                If Not bPassedEdits Then
                    Exit Function
                End If
                ' typBatchCard is passed ByRef, so the quantity added is the one
                ' UpdateChildBatchCard actually saved, which can be less than the shortfall.
                lowLevelBatchCardQtyTotal += typBC.Quantity
            Loop

            If bPassedEdits Then
                ' A fixed-size work centre can overshoot. Example: a shortfall of 280 with minimum
                ' and maximum both 100 adds three cards of 100, so a total of 1300 replaces the
                ' master quantity of 1280.
                If gcmlFunction.RoundNumber(typMasterBatch.Quantity, 2) <> gcmlFunction.RoundNumber(lowLevelBatchCardQtyTotal, 2) Then
                    If lowLevelBatchCardQtyTotal > 10 Then
                        ' Totals above 10 are kept to three decimals and smaller ones to four, the
                        ' same rule UpdateChildBatchCard uses for card quantities.
                        typMasterBatch.Quantity = gcmlFunction.RoundNumber(lowLevelBatchCardQtyTotal, 3)
                    Else
                        typMasterBatch.Quantity = gcmlFunction.RoundNumber(lowLevelBatchCardQtyTotal, 4)
                    End If

                    strSQL = "UPDATE FML_MasterBatch "
                    strSQL &= " SET Quantity = " & typMasterBatch.Quantity
                    strSQL &= " WHERE ID = " & typMasterBatch.ID
                    ' The master row's quantity is corrected in the same transaction, so it
                    ' matches the sum of its cards when the caller commits.
                    bPassedEdits = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
            End If
            Return bPassedEdits
        Catch ex As Exception
            bPassedEdits = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If Not prgProgress Is Nothing Then
                prgProgress.Visible = False
            End If
            If Not lblProgress Is Nothing Then
                lblProgress.Visible = False
            End If
        End Try
        Return bPassedEdits
    End Function

    ''' <summary>
    ''' Update Topmost Batch Card
    ''' </summary>
    ''' <param name="typBatchCard"></param>
    ''' <param name="lstUseFormWorkCentres"></param>
    ''' <param name="lTopMostMasterBatchID"></param>
    ''' <param name="prgProgress"></param>
    ''' <param name="lblProgress"></param>
    ''' <param name="lstNewBCQty"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks>NOTES QTY SET MANUALLY OUTSIDE OF THIS METHOD</remarks>
    Private Shared Function UpdateTopLevelBatchCard(ByVal typBatchCard As cls_FML_BatchCard, _
                                                    ByVal lstUseFormWorkCentres As List(Of cls_FML_FMWorkCentre), _
                                                    ByVal lTopMostMasterBatchID As Long, _
                                                    ByVal typConnection As clsConnectionVars, _
                                                    Optional ByRef lstExtraMasterBatchIDs As List(Of Long) = Nothing, _
                                                    Optional ByRef prgProgress As ProgressBar = Nothing, _
                                                    Optional ByRef lblProgress As Label = Nothing, _
                                                    Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing) As Boolean

        ' Saves a new quantity on an existing card and then regenerates the cards below it. Stock
        ' commitments are released before the card and its lines are rewritten and re-applied
        ' afterwards, so they follow the new line quantities. Any step that fails stops the chain
        ' and returns False.
        Dim bPassedEdits As Boolean = False
        Try
            Dim strSQL As String = ""

            ' A fresh copy from the database is changed instead of the passed object, so only the
            ' quantity, formula quantity and creation flags come from the caller and every other
            ' column keeps its stored value.
            Dim typBatchCardCopy As cls_FML_BatchCard = clsBatchCard.GetFML_BatchCard(typBatchCard.ID, typConnection, True, False)
            ' A card cannot be set below what it has already produced. Example: with 120
            ' completed, a requested 100 shows a message and returns False.
            If typBatchCard.Quantity < typBatchCardCopy.QtyCompleted Then
                typConnection.chlHandler.MLMsg_Handler("Cannot change to less than the amount already completed", MsgBoxStyle.Exclamation)
                Return False
            End If
            typBatchCardCopy._CreateSubBatches = typBatchCard._CreateSubBatches
            typBatchCardCopy._CreateAllLevels = typBatchCard._CreateAllLevels
            ' The stored quantity is kept as _OldQuantity before the new one is set, for code
            ' later in the chain that compares the two.
            typBatchCardCopy._OldQuantity = typBatchCardCopy.Quantity
            typBatchCardCopy.Quantity = typBatchCard.Quantity
            typBatchCardCopy.FormulaQty = typBatchCard.FormulaQty
            typBatchCardCopy._UpdateAllChildren = False
            ' Commitments are rolled back without committing the transaction, because the whole
            ' regeneration must succeed or fail together.
            bPassedEdits = clsBatchCard.RollbackCommitments(typBatchCardCopy.ID, typBatchCardCopy.WarehouseID, False, typConnection) 'do not commit as we are inside a transaction
            If bPassedEdits Then
                strSQL = clsBatchCard.GetSQL_Update_FML_BatchCard(typBatchCardCopy, "", typConnection)
                bPassedEdits = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If
            If bPassedEdits Then
                ' The card's lines are rewritten only after the card row is updated, and
                ' commitments are re-applied only after the lines exist.
                bPassedEdits = clsBatchCardLine.SaveBatchCardLines(typBatchCardCopy, typConnection)
            End If
            If bPassedEdits Then
                bPassedEdits = clsBatchCard.ReApplyCommittments(typBatchCardCopy.ID, False, typBatchCardCopy.WarehouseID, typConnection)
            End If

            If bPassedEdits And typBatchCardCopy._CreateSubBatches Then
                Dim bIsForecast As Boolean = False
                'Next we update sub batches with quantities already created from ths sub
                Select Case typBatchCardCopy.StatusID
                    ' Both forecast and forecast-proposed cards make the sub-batches below them
                    ' forecast as well.
                    Case clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection, ReturnTypes.ID), clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnection, ReturnTypes.ID)
                        bIsForecast = True
                End Select
                ' The card-level overload is used here, so children of this card that live in
                ' other master batches are handled through their own masters.
                bPassedEdits = UpdateChildBatchCards(typBatchCardCopy, lstUseFormWorkCentres, lTopMostMasterBatchID, typBatchCardCopy._CreateAllLevels, bIsForecast, typConnection, prgProgress, lblProgress, lstExtraMasterBatchIDs, lstNewBCQty)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bPassedEdits
    End Function

    Private Shared Function UpdateChildBatchCards(ByVal typParentBatch As cls_FML_BatchCard, _
                                    ByVal lstUseFormWorkCentres As List(Of cls_FML_FMWorkCentre), _
                                    ByVal lTopMostMasterBatchID As Long, _
                                    ByVal bCreateAllLevels As Boolean, _
                                    ByVal bIsForecast As Boolean, _
                                    ByVal typConnection As clsConnectionVars, _
                                    Optional ByRef prgProgress As ProgressBar = Nothing, _
                                    Optional ByRef lblProgress As Label = Nothing, _
                                    Optional ByRef lstExtraMasterBatchIDs As List(Of Long) = Nothing, _
                                    Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing) As Boolean

        ' Brings the children of one batch card in line with the parent's quantity. Children in
        ' the same master batch are re-quantified here through UpdateChildBatchCard, and any
        ' remainder becomes new cards. Children in other master batches have that master's
        ' quantity recomputed and are regenerated through the master-level overload, and these
        ' mutual calls walk the whole tree.
        Dim bPassedEdits As Boolean = False
        Try
            Dim strSQL As String = ""
            Dim dstChildBatches As DataSet
            Dim lstFirstLevelBatchCards As New List(Of cls_FML_BatchCard)
            Dim lstChildMasterbatchIDs As New List(Of Long)
            Dim clsChildMasterBatch As cls_FML_MasterBatch
            Dim lChildMasterBatchID As Long
            Dim lTopBatchCardID As Long = -1
            Dim lStatusID As Long
            lStatusID = clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", -1, ReturnTypes.NumField1, False)
            ' Children are found through ParentBatchCardID, skipping those in the status whose ID
            ' GetID returns for the parameter above.
            strSQL = clsBatchCard.GetSQL_FML_BatchCard(typConnection, "WHERE BC.ParentBatchCardID = " & typParentBatch.ID & " AND BC.StatusID <> " & lStatusID)
            dstChildBatches = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstChildBatches)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    ' A card without children is already consistent, so nothing is written and the
                    ' result is True.
                    bPassedEdits = True
                Case TrueFalseErrorType.False
                    lstFirstLevelBatchCards.Clear() 'top level batch cards
                    lstChildMasterbatchIDs.Clear() 'child master batchs
                    For Each dvrChildBatch As DataRowView In dstChildBatches.Tables(0).DefaultView
                        Dim typBatchCard As cls_FML_BatchCard = Nothing
                        lChildMasterBatchID = dvrChildBatch("MasterBatchID")
                        ' Children in the parent's own master batch are loaded in full for
                        ' re-quantifying; for other master batches only the ID is kept, once each,
                        ' because those are handled as whole master batches further down.
                        If lChildMasterBatchID = typParentBatch.MasterBatchID Then 'if in same batch card so sub is attached to it and add to the top level list for this master
                            typBatchCard = clsBatchCard.GetFML_BatchCard(dvrChildBatch("ID"), typConnection, True, False)
                            lstFirstLevelBatchCards.Add(typBatchCard)
                        ElseIf lChildMasterBatchID > 0 AndAlso Not lstChildMasterbatchIDs.Contains(lChildMasterBatchID) Then
                            lstChildMasterbatchIDs.Add(lChildMasterBatchID)
                        End If
                    Next
                    Dim bCreateSubBatches As Boolean = False

                    'If we are creating the batches from the main one, then the top level order would be using stock
                    If typParentBatch._UseExistingStock Then
                        bCreateSubBatches = True
                    End If
                    Dim typProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lTopBatchCardID, typParentBatch.ProductID, typParentBatch.UOMID)
                    ' The formula quantity equals the card quantity when the product's alternative
                    ' unit is the formula's unit; otherwise the card quantity is converted into
                    ' the formula's unit and rounded to two decimals.
                    If typProdAltUOM.UOMID = typParentBatch.Formula.UOMID Then
                        typParentBatch.FormulaQty = typParentBatch.Quantity
                    Else
                        typParentBatch.FormulaQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typParentBatch.UOMID, typParentBatch.Formula.UOMID, typParentBatch.ProductID, typParentBatch.Quantity, typConnection)
                        typParentBatch.FormulaQty = gcmlFunction.RoundNumber(typParentBatch.FormulaQty, 2)
                    End If
                    Dim dvWastage As DataView = clsFML_Wastage.GetFML_WastageLinesForFormula_Cached(typParentBatch.FormulaID, typConnection)
                    'Loop through the existing BCs and change the quantity, if necessary removing any subbatches
                    'all the next level batchcards linked to this batchcard
                    For Each typBC As cls_FML_BatchCard In lstFirstLevelBatchCards
                        Dim dblBatchCardQty As Decimal = 0
                        'Loop through all the changes to this part in the BOM at the current master level only
                        dblBatchCardQty = clsBatchCard.GetChildTotalBatchQty(typParentBatch, typBC.ProductID, typBC.FormulaID, typConnection, lstNewBCQty)
                        typBC.Quantity = dblBatchCardQty
                        ' Master batch creation is allowed here, so a child that now needs several
                        ' batches can be moved into a new child master batch.
                        bPassedEdits = UpdateChildBatchCard(typBC, bCreateAllLevels, dvWastage, lstUseFormWorkCentres, True, bIsForecast, typConnection, lstExtraMasterBatchIDs, lTopMostMasterBatchID, 0, prgProgress, lblProgress, lstNewBCQty)
                        'Subtract the quantity planned for these quantities already planned in other batches
                        'And create additional child levels in other batches to cover the excess
                        'this can happen if the order requirements are broken down with other mater batchcards
                        'that are issued before this batch
                        dblBatchCardQty = dblBatchCardQty - typBC.Quantity
                        ' Any part of the required quantity not taken by the saved card becomes
                        ' further cards, each shrinking the remainder by its saved quantity, until
                        ' less than half a hundredth is left.
                        Do While Math.Round(dblBatchCardQty, 2) > 0
                            ' A zero ID sends the card down the insert path of
                            ' UpdateChildBatchCard, and the batch number is built from the
                            ' parent's original number and the child level.
                            typBC.ID = 0
                            typBC.Quantity = dblBatchCardQty
                            typBC.QtyCompleted = 0
                            typBC.BatchNumber = typParentBatch._OrigBatchNumber & "-" & typBC._ChildLevel
                            If bIsForecast Then
                                typBC.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection, ReturnTypes.ID)
                            Else
                                typBC.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection, ReturnTypes.ID)
                            End If
                            bPassedEdits = UpdateChildBatchCard(typBC, bCreateAllLevels, dvWastage, lstUseFormWorkCentres, True, bIsForecast, typConnection, lstExtraMasterBatchIDs, lTopMostMasterBatchID, 0, prgProgress, lblProgress, lstNewBCQty)
                            dblBatchCardQty = dblBatchCardQty - typBC.Quantity
                        Loop
                        If dblBatchCardQty > 0 Then
                        End If
                        If bPassedEdits = False Then
                            Exit Function
                        End If
                    Next

                    ' Each child master batch is reloaded with its lines, its quantity is
                    ' recomputed from its own parent card, and it is regenerated by the
                    ' master-level overload.
                    For Each lChildMasterBatchID In lstChildMasterbatchIDs
                        clsChildMasterBatch = GetFML_MasterBatch(lChildMasterBatchID, typConnection, True)
                        Dim clsParentBatchCard As cls_FML_BatchCard = clsBatchCard.GetFML_BatchCard(clsChildMasterBatch._ParentBatchCardID, typConnection, True, False)
                        clsChildMasterBatch.Quantity = clsBatchCard.GetChildTotalBatchQty(clsParentBatchCard, clsChildMasterBatch.ProductID, clsChildMasterBatch.FormulaID, typConnection, lstNewBCQty)
                        bPassedEdits = UpdateChildBatchCards(clsChildMasterBatch, lstUseFormWorkCentres, lTopMostMasterBatchID, bIsForecast, typConnection, lstExtraMasterBatchIDs, prgProgress, lblProgress, lstNewBCQty)
                        If bPassedEdits = False Then
                            Exit Function
                        End If
                    Next
                Case Else
            End Select
            ' Reaching this point means no early exit was taken, so the result is True.
            bPassedEdits = True
        Catch ex As Exception
            bPassedEdits = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bPassedEdits
    End Function


    ''' <summary>
    ''' Update assocaited batch cards
    ''' </summary>
    ''' <param name="typBatchCard"></param>
    ''' <param name="bAllowCreationOfMasterBatch">Only true if this is a topmost batchcard of the master mb</param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function UpdateChildBatchCard(ByRef typBatchCard As cls_FML_BatchCard, _
                                                 ByVal bCreateSubLevels As Boolean, _
                                                 dtvWastage As DataView, _
                                                 ByVal lstUseFormWorkCentres As List(Of cls_FML_FMWorkCentre), _
                                                 ByVal bAllowCreationOfMasterBatch As Boolean, _
                                                 ByVal bIsForecast As Boolean, _
                                                 ByVal typConnection As clsConnectionVars, _
                                                  Optional ByVal lstExtraMasterBatchIDs As List(Of Long) = Nothing, _
                                                  Optional lTopMostMasterBatchID As Long = 0, _
                                                  Optional lTopMostBatchCardID As Long = 0, _
                                                  Optional ByRef prgProgress As ProgressBar = Nothing, _
                                                  Optional ByRef lblProgress As Label = Nothing, _
                                                  Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing) As Boolean

        ' Sizes one card against its formula's work centre and saves it. When more than one batch
        ' is needed and master creation is allowed, the quantity moves into a new child master
        ' batch and this card is cancelled. Otherwise the card takes one batch's size and is
        ' cancelled, inserted or updated, and its own children are then regenerated.
        Dim bPassedEdits As Boolean = False
        Try
            Dim lMainFMWorkCentreID As Long
            Dim bCancelBatchCard As Boolean = False
            Dim typFMWorkCentre As cls_FML_FMWorkCentre = Nothing
            Dim dblMaxBatchBatchCardQty As Decimal
            Dim typProduct As cls_Product
            Dim lProdAltUOMID As Long = -1

            ' Lowering rules: a card brought to zero with nothing completed is cancelled, and one
            ' set below its completed amount is raised to that amount. Example: a requested 40
            ' with 60 completed becomes 60.
            If typBatchCard.Quantity <= typBatchCard._OldQuantity Then 'Only check if we are lowering quantity
                If typBatchCard.Quantity = 0 And typBatchCard.QtyCompleted = 0 Then 'cancel level if this results in a zero quantity
                    bCancelBatchCard = True
                ElseIf typBatchCard.Quantity < typBatchCard.QtyCompleted Then 'expected quantity is less that actually already completed
                   typBatchCard.Quantity = typBatchCard.QtyCompleted
                End If

            End If


            ' The caller's list of chosen work centres takes priority, and the formula's default
            ' work centre is used only when the list has none for this formula.
            If Not lstUseFormWorkCentres Is Nothing Then
                typFMWorkCentre = clsFMWorkCentre.GetFMWCListItem(typBatchCard.FormulaID, lstUseFormWorkCentres, typConnection)
                If typFMWorkCentre IsNot Nothing Then
                    lMainFMWorkCentreID = typFMWorkCentre.ID
                End If
            End If
            If lMainFMWorkCentreID = 0 Then
                lMainFMWorkCentreID = clsFMWorkCentre.GetFMWorkCentreID(typBatchCard.FormulaID, typConnection)
                typFMWorkCentre = clsFMWorkCentre.GetFML_FMWorkCentre(lMainFMWorkCentreID, typConnection, False)
            End If
            If lMainFMWorkCentreID = 0 Then
                ' Without any work centre the card cannot be sized, so the user is shown the
                ' formula's code and the method returns False.
                Dim typFormula As New clsFormula
                Dim strFormulaCode As String = ""
                Dim strFormulaDescription As String = ""
                typFormula.GetDetails(typBatchCard.FormulaID, strFormulaCode, strFormulaDescription, "", "", eSearchField.ID, typConnection.chlHandler)
                typConnection.chlHandler.MLMsg_Handler("clsBatchCard_4", MsgBoxStyle.Exclamation, {strFormulaCode})
                Return False
            End If
            typBatchCard.FMWorkCentreID = lMainFMWorkCentreID
            ' The card gets its own clone of the work centre, so later changes to the card's copy
            ' do not reach the shared list.
            typBatchCard.FMWorkCentre = typFMWorkCentre.Clone
            ' The work centre's maximum is converted from its capacity unit into the card's unit
            ' before any comparison.
            dblMaxBatchBatchCardQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typFMWorkCentre.CapacityUOMID, typBatchCard.UOMID, typBatchCard.ProductID, typFMWorkCentre.MaxQuantity, typConnection)
            typProduct = clsProduct.GetProduct(typConnection, typBatchCard.ProductID, False, True)
            Dim typProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lProdAltUOMID, typBatchCard.ProductID, typBatchCard.UOMID)
            ' The default procedure of the formula is read because a new master batch created
            ' below needs a ProcedureID.
            Dim typProcedure As cls_FML_Procedure = clsProcedure.GetFML_Procedure_Cached("WHERE FormulaID = " & typBatchCard.FormulaID & " AND DefaultEntry = " & YesNoType.Yes, typConnection, False)

            'If we are updating BOM the Qty sholdn't change
            Dim lNumBatches As Integer
            Dim decBatchQty As Decimal
            Dim decNewBCQty As Decimal
            decNewBCQty = typBatchCard.Quantity

            decBatchQty = decNewBCQty
            Dim decRemainder As Decimal
            ' For a fixed-size work centre (Min equals Max and is above zero) every card gets
            ' exactly the maximum, and only the number of cards varies. Example with a maximum of
            ' 100: 280 gives 2 whole batches with a remainder of 80. Since 80 is above 0.1, a third
            ' batch is added, giving three cards of 100. A remainder of 0.1 or less is ignored, so
            ' 200.05 stays at two cards.
            If typFMWorkCentre.MinQuantity = typFMWorkCentre.MaxQuantity And typFMWorkCentre.MinQuantity > 0 Then
                lNumBatches = Int(decBatchQty / dblMaxBatchBatchCardQty)
                decRemainder = CDec((decBatchQty Mod dblMaxBatchBatchCardQty))
                If decRemainder > 0.1 Then
                    lNumBatches += 1
                End If
                decBatchQty = dblMaxBatchBatchCardQty
            ElseIf decBatchQty > dblMaxBatchBatchCardQty And typFMWorkCentre.MaxQuantity > 0 Then
                lNumBatches = gcmlFunction.RoundNumber(decBatchQty / dblMaxBatchBatchCardQty, 0)
                If lNumBatches < decBatchQty / dblMaxBatchBatchCardQty Then lNumBatches += 1
                decBatchQty = decBatchQty / lNumBatches
            Else
                ' A quantity within capacity, or a work centre with no maximum, stays as one batch
                ' holding the whole quantity.
                lNumBatches = 1
            End If
            ' Quantities above 10 are rounded to three decimals and smaller ones to four.
            If decBatchQty > 10 Then
                decBatchQty = gcmlFunction.RoundNumber(decBatchQty, 3)
            Else
                decBatchQty = gcmlFunction.RoundNumber(decBatchQty, 4)
            End If
            ' Only a call with master creation allowed can split the card into a new master batch;
            ' otherwise the card keeps a single batch's size and the caller adds the remaining
            ' quantity itself.
            If lNumBatches > 1 And bAllowCreationOfMasterBatch Then
                'We are in topmost batchcard creation, so create a new master batch and set all inividual batchcards to point to it, taking into account any dyes from the first level of this batchcard
                Dim newMasterBatch As New cls_FML_MasterBatch
                newMasterBatch.ProductID = typBatchCard.ProductID
                newMasterBatch.FormulaID = typBatchCard.FormulaID
                newMasterBatch.FMWorkCentreID = typFMWorkCentre.ID
                newMasterBatch.ScheduleStartDate = Now
                ' The new master batch holds the card's whole requested quantity, not one batch's
                ' share.
                newMasterBatch.Quantity = decNewBCQty 'typBatchCard.Quantity
                newMasterBatch.ProcedureID = typProcedure.ID
                newMasterBatch.UOMID = typBatchCard.UOMID

                ' A forecast card makes a forecast master batch and a forecast-proposed card a
                ' proposed forecast one. Otherwise the new master is ChildWIP when the caller is
                ' collecting extra master batch IDs and Entered when it is not.
                If typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection, ReturnTypes.ID) Then
                    newMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Forecast, ReturnTypes.NumField1, False)
                ElseIf typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnection, ReturnTypes.ID) Then
                    newMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.ProposedForecast, ReturnTypes.NumField1, False)
                Else
                    If lstExtraMasterBatchIDs IsNot Nothing Then
                        newMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.ChildWIP, ReturnTypes.NumField1, False)
                    Else
                        newMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Entered, ReturnTypes.NumField1, False)
                    End If
                End If
                ' With an empty BatchLines array, the insert below writes the master row while its
                ' SaveBatches loop has no card to insert.
                newMasterBatch.BatchLines = New cls_FML_BatchCard() {}
                ' The insert joins the open transaction and records the shared topmost ID rather
                ' than becoming a topmost master itself.
                bPassedEdits = InsertFML_MasterBatch(newMasterBatch, lstUseFormWorkCentres, typConnection, True, lstExtraMasterBatchIDs, lTopMostMasterBatchID, False, Nothing, Nothing, Nothing, 0)

                If lstExtraMasterBatchIDs IsNot Nothing Then 'masterbatch id list for lookiing up orphaned mb's
                    lstExtraMasterBatchIDs.Add(newMasterBatch.ID)
                End If

                If Not bPassedEdits Then Exit Function
                ' The original card is cancelled and the method returns here, so the child
                ' regeneration at the end is not run for it.
                bPassedEdits = clsBatchCard.CancelBatchCard(typBatchCard.ID, True, typConnection, False, 0, Nothing, Nothing, False)
                Return bPassedEdits
            Else 'Otherwise amend the batchcard quantity and checek if we need sub children 'BCUPDATE'
                ' The card now carries one batch's size, which callers read back through the ByRef
                ' parameter to work out what quantity is still uncovered.
                typBatchCard.Quantity = decBatchQty
                If bCancelBatchCard Then
                    bPassedEdits = clsBatchCard.CancelBatchCard(typBatchCard.ID, True, typConnection, False, 0, Nothing, Nothing, False)
                    ' A cancelled card reports a zero quantity back to the caller.
                    typBatchCard.Quantity = 0
                ElseIf typBatchCard.ID = 0 Then 'Create new
                    ' A new card is inserted without sub-batch creation, with nothing completed,
                    ' and with a batch number made from the original batch number and its child
                    ' level.
                    typBatchCard._CreateSubBatches = False
                    typBatchCard.QtyCompleted = 0
                    typBatchCard.Notes = typBatchCard.Notes
                    typBatchCard.BatchNumber = typBatchCard._OrigBatchNumber & "-" & typBatchCard._ChildLevel
                    bPassedEdits = clsBatchCard.InsertFML_BatchCard(typBatchCard, lstUseFormWorkCentres, typConnection, True, True, lstExtraMasterBatchIDs, 0, False, prgProgress, lblProgress, lstNewBCQty, 0)
                Else
                    ' For an existing card the formula quantity is set equal to the new quantity
                    ' before it is updated.
                    typBatchCard.FormulaQty = typBatchCard.Quantity
                    bPassedEdits = clsBatchCard.UpdateFML_BatchCard(typBatchCard, lstUseFormWorkCentres, typConnection, prgProgress, lblProgress, True, False, 0)
                End If
            End If

            'Once we have created the top level BC do the sublevels
            If bPassedEdits Then
                ' After the card is saved its own children are regenerated, with no forced
                ' quantities passed down from this level.
                bPassedEdits = UpdateChildBatchCards(typBatchCard, lstUseFormWorkCentres, lTopMostMasterBatchID, typBatchCard._CreateAllLevels, bIsForecast, typConnection, prgProgress, lblProgress, lstExtraMasterBatchIDs, Nothing)
            End If

        Catch ex As Exception
            bPassedEdits = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bPassedEdits
    End Function
    ''' <summary>
    ''' Sets one master batch's status in a transaction of its own; a zero ID returns False without
    ''' touching the database.
    ''' </summary>
    Public Shared Function ChangeStatus(lMasterBatchID As Long, eStatus As eMasterBatchStatus, typConnection As clsConnectionVars) As Boolean
        Dim bPassedEdits As Boolean = False
        Try
            Dim strSQL As String = ""
            If lMasterBatchID = 0 Then GoTo ExitFrom
            ' The GoTo jumps straight to the return, skipping the rest when no transaction could
            ' be opened.
            bPassedEdits = typConnection.dbcConnector.BeginTransaction()
            If Not bPassedEdits Then GoTo ExitFrom
            strSQL = GetSQL_UpdateMasterBatchStatus(lMasterBatchID, eStatus, typConnection)
            bPassedEdits = typConnection.dbcConnector.ExecTransaction(strSQL)
            If Not bPassedEdits Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            If bPassedEdits Then
                ' Commit only runs after a successful update, and a failed commit falls through to
                ' the rollback like any other failure.
                bPassedEdits = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bPassedEdits Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            bPassedEdits = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
ExitFrom:
        Return bPassedEdits
    End Function
    ''' <summary>
    ''' Get the list of all Batchcard IDs associated with a FML_MasterBatchID irrespective of where they are in multiple layers
    ''' </summary>
    ''' <param name="lMasterBatchID"></param>
    ''' <returns>String eg 23,232,43</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllChildBatchCardIDs(lMasterBatchID As Long, ByRef sJoinedIDString As String, typConnection As clsConnectionVars) As Boolean
        ' Runs the FML_MasterBatchGetSubBatches procedure, whose first row holds comma-separated
        ' card IDs in column 0 and batch numbers in column 1. True means sJoinedIDString now holds
        ' at least one ID; every other outcome returns False with an empty string. Callers place
        ' the string straight into SQL IN lists.
        Dim bReturn As Boolean = False
        Try
            Dim strSQL As String = ""
            sJoinedIDString = ""
            ' Zero or negative IDs are rejected before any query is run.
            If lMasterBatchID <= 0 Then
                Return False
            End If
            strSQL = "EXEC FML_MasterBatchGetSubBatches " & lMasterBatchID.ToString
            Dim dstPL As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstPL)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Dim strIDs As String = dstPL.Tables(0).DefaultView(0)(0)
                    Dim strBNs As String = dstPL.Tables(0).DefaultView(0)(1)
                    Dim arrIDs() As String = strIDs.Split(",")
                    Dim arrBNs() As String = strBNs.Split(",")
                    ' An empty ID column splits into one empty element, which counts as having no
                    ' child cards.
                    If arrIDs.Length = 1 And arrIDs(0).Length = 0 Then
                        Return False
                    End If
                    sJoinedIDString = strIDs

                Case Else
            End Select
            bReturn = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Get the list of all Batchcard IDs associated with a FML_MasterBatchID irrespective of where they are in multiple layers
    ''' </summary>
    ''' <param name="typMasterBatch"></param>
    ''' <param name="alBatchCardID"></param>
    ''' <returns>alBatchCardID array of all batch card ids associated with this typMaster,batchcard</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllChildBatchCardIDs(typMasterBatch As cls_FML_MasterBatch, ByRef alBatchCardID() As Long, typConnection As clsConnectionVars) As Boolean
        ' Turns the comma-separated ID string into numbers with Val. Example: "23,232,43" gives an
        ' array of 23, 232 and 43. The array is only resized on success, so on failure the
        ' caller's array is left as it was.
        Dim bReturn As Boolean = False
        Try
            Dim sIDs As String = ""
            bReturn = GetAllChildBatchCardIDs(typMasterBatch.ID, sIDs, typConnection)
            If bReturn Then
                Dim arrID As String() = sIDs.Split(",")
                ReDim alBatchCardID(arrID.Count - 1)
                For i As Integer = 0 To arrID.Count - 1
                    alBatchCardID(i) = Val(arrID(i))
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Loads the master batch without its lines and hands it to the overload below.
    ''' </summary>
    Public Shared Function ChangeStatusOnSubBatchCards(lMasterBatchID As Long, eNewBCStatus As eBatchCardStatus, typConnection As clsConnectionVars) As Boolean
        Try
            Return ChangeStatusOnSubBatchCards(GetFML_MasterBatch(lMasterBatchID, typConnection), eNewBCStatus, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets every descendant card to the new status in one UPDATE run by CompleteTransaction. A
    ''' missing or unsaved master batch, or one with no child cards, returns False; an exception
    ''' also ends the function with its default False.
    ''' </summary>
    Public Shared Function ChangeStatusOnSubBatchCards(typMasterBatch As cls_FML_MasterBatch, eNewBCStatus As eBatchCardStatus, typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            Dim sBatchCardIDsCSL As String = ""
            If typMasterBatch Is Nothing OrElse typMasterBatch.ID = 0 Then
                Return False
            End If
            If Not GetAllChildBatchCardIDs(typMasterBatch.ID, sBatchCardIDsCSL, typConnection) Then
                Return False
            End If
            strSQL = "UPDATE FML_BatchCard SET StatusID = " & clsBatchCardStatusVar.GetValue(eNewBCStatus, typConnection, ReturnTypes.ID)
            strSQL &= " WHERE FML_BatchCard.ID IN(" & sBatchCardIDsCSL & ")"
            Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Moves every descendant card and each master batch those cards belong to onto the new date in
    ''' one transaction. The start and end dates of each card are both set to that date. A date in
    ''' or before 1900 is rejected as not set.
    ''' </summary>
    Public Shared Function ChangeSchedDateOnSubBatchCards(typMasterBatch As cls_FML_MasterBatch, dtNewScheduleStartDate As Date, typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            Dim sBatchCardIDsCSL As String = ""
            If typMasterBatch Is Nothing OrElse typMasterBatch.ID = 0 OrElse dtNewScheduleStartDate.Year <= 1900 Then
                Return False
            End If
            If Not GetAllChildBatchCardIDs(typMasterBatch.ID, sBatchCardIDsCSL, typConnection) Then
                Return False
            End If

            'update subtachecards
            strSQL = " UPDATE FML_BatchCard SET ScheduledDate = " & typConnection.dbcConnector.Date2SQL(dtNewScheduleStartDate)
            strSQL &= " ,ScheduledEndDate = " & typConnection.dbcConnector.Date2SQL(dtNewScheduleStartDate)
            strSQL &= " WHERE FML_BatchCard.ID IN(" & sBatchCardIDsCSL & ") " & vbNewLine
            'update root masterbatch
            strSQL &= " UPDATE FML_MasterBatch SET ScheduleStartDate = " & typConnection.dbcConnector.Date2SQL(dtNewScheduleStartDate)
            strSQL &= " WHERE FML_MasterBatch.ID IN "
            strSQL &= " (SELECT MasterBatchID FROM FML_BatchCard WHERE ID IN(" & sBatchCardIDsCSL & ")) " & vbNewLine

            Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Insert_FML_MasterBatch( _
           typFML_MasterBatch As cls_FML_MasterBatch, _
           ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            With typFML_MasterBatch
                strSQL = " INSERT INTO [FML_MasterBatch] "
                strSQL &= " ( "
                strSQL &= "  [BatchNumber] "
                strSQL &= ", [SalesOrderLineID] "
                strSQL &= ", [ProductID] "
                strSQL &= ", [FormulaID] "
                strSQL &= ", [FMWorkCentreID] "
                strSQL &= ", [ScheduleStartDate] "
                strSQL &= ", [ScheduleDueDate] "
                strSQL &= ", [Quantity] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [ProcedureID] "
                strSQL &= ", [Notes] "
                strSQL &= ", [UOMID] "
                strSQL &= ", [StatusID] "
                strSQL &= ", [EnteredByID] "
                strSQL &= ", [EnteredDate] "
                strSQL &= ", [LastUserID] "
                strSQL &= ", [TopMostMasterBatchID] "
                strSQL &= ", [DoNotSchedule] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  @BatchNumber "
                strSQL &= ", " & .SalesOrderLineID
                strSQL &= ", " & .ProductID
                strSQL &= ", " & .FormulaID
                strSQL &= ", " & .FMWorkCentreID
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ScheduleStartDate)
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ScheduleDueDate)
                strSQL &= ", " & .Quantity
                strSQL &= ", getdate() "
                strSQL &= ", " & .ProcedureID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", " & .UOMID
                strSQL &= ", " & .StatusID
                strSQL &= ", " & typConnection.chlHandler.UserID
                strSQL &= ", GetDate() "
                strSQL &= ", " & typConnection.chlHandler.UserID
                strSQL &= ", " & .TopMostMasterBatchID
                strSQL &= ", " & .DoNotSchedule
                strSQL &= " ) "
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function


    ''' <summary>
    ''' Rewrites every editable column of the row selected by ID, including BatchNumber, while
    ''' EnteredByID and EnteredDate keep their stored values and LastUpdated takes the server time.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_MasterBatch( _
                typFML_MasterBatch As cls_FML_MasterBatch, _
                ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            With typFML_MasterBatch
                strSQL = " UPDATE [FML_MasterBatch] "
                strSQL &= " SET "
                strSQL &= "  [BatchNumber] = " & typConnection.dbcConnector.Str2SQL(.BatchNumber)
                strSQL &= ", [SalesOrderLineID] = " & .SalesOrderLineID
                strSQL &= ", [ProductID] = " & .ProductID
                strSQL &= ", [FormulaID] = " & .FormulaID
                strSQL &= ", [FMWorkCentreID] = " & .FMWorkCentreID
                strSQL &= ", [ScheduleStartDate] = " & typConnection.dbcConnector.Date2SQL(.ScheduleStartDate)
                strSQL &= ", [ScheduleDueDate] = " & typConnection.dbcConnector.Date2SQL(.ScheduleDueDate)
                strSQL &= ", [Quantity] = " & .Quantity
                strSQL &= ", [LastUpdated] = getdate() "
                strSQL &= ", [ProcedureID] = " & .ProcedureID
                strSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", [UOMID] = " & .UOMID
                strSQL &= ", [StatusID] = " & .StatusID
                strSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID.ToString
                strSQL &= ", [TopMostMasterBatchID] = " & .TopMostMasterBatchID
                strSQL &= ", [DoNotSchedule] = " & .DoNotSchedule
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function


    ''' <summary>
    ''' The orphan correction runs in the same SQL batch as the delete, so no other master batch is
    ''' left pointing at the removed row.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_MasterBatch(lMasterBatchID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [FML_MasterBatch] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & lMasterBatchID.ToString & vbNewLine
            strSQL &= GetSQL_CorrectOrphanedMasterBatch(typConnection)
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Resets TopMostMasterBatchID to zero on every master batch whose topmost ID points to a row
    ''' that no longer exists. Example: after deleting master 5, masters 7 and 8 that named 5 as
    ''' topmost are set to 0.
    ''' </summary>
    Public Shared Function GetSQL_CorrectOrphanedMasterBatch(ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " UPDATE FML_MasterBatch SET TopMostMasterBatchID = 0 " & vbNewLine
            strSQL &= " FROM FML_MasterBatch MB " & vbNewLine
            strSQL &= " WHERE " & vbNewLine
            strSQL &= "    (NOT EXISTS (SELECT ID FROM FML_MasterBatch WHERE MB.TopMostMasterBatchID  = FML_MasterBatch.ID) " & vbNewLine
            strSQL &= "     AND MB.TopMostMasterBatchID>0) " & vbNewLine
            strSQL &= " " & vbNewLine
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended unchanged after the FROM clause, so it must supply its own WHERE and
    ''' ordering.
    ''' </summary>
    Public Shared Function GetSQL_FML_MasterBatch(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [BatchNumber] "
            strSQL &= ", [SalesOrderLineID] "
            strSQL &= ", [ProductID] "
            strSQL &= ", [FormulaID] "
            strSQL &= ", [FMWorkCentreID] "
            strSQL &= ", [ScheduleStartDate] "
            strSQL &= ", [ScheduleDueDate] "
            strSQL &= ", [Quantity] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [ProcedureID] "
            strSQL &= ", [Notes] "
            strSQL &= ", [UOMID] "
            strSQL &= ", [StatusID] "
            strSQL &= ", [EnteredByID] "
            strSQL &= ", [EnteredDate] "
            strSQL &= ", [LastUserID] "
            strSQL &= ", [TopMostMasterBatchID] "
            strSQL &= ", [DoNotSchedule] "
            strSQL &= " FROM [FML_MasterBatch] "
            strSQL &= sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' The stored status is the MASTER_BATCH_STATUS parameter ID found by matching the enum value
    ''' against NumField1.
    ''' </summary>
    Public Shared Function GetSQL_UpdateMasterBatchStatus(lMasterBatchID As Long, eStatus As eMasterBatchStatus, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " UPDATE FML_MasterBatch SET StatusID = " & clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eStatus, ReturnTypes.NumField1, False)
            strSQL &= " WHERE ID = " & lMasterBatchID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Wraps the clause-based overload with a lookup by ID.
    ''' </summary>
    Public Shared Function GetFML_MasterBatch(ByVal lFML_MasterBatchID As Long, ByVal typConnection As clsConnectionVars, Optional bAlsoLoadBatchLines As Boolean = False) As cls_FML_MasterBatch
        Dim typFML_MasterBatch As New cls_FML_MasterBatch
        Try
            typFML_MasterBatch = GetFML_MasterBatch(" WHERE [ID] = " & lFML_MasterBatchID, bAlsoLoadBatchLines, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_MasterBatch
    End Function
       

    Public Shared Function GetFML_MasterBatch(ByVal sSearchClause As String, bAlsoLoadBatchLines As Boolean, ByVal typConnection As clsConnectionVars) As cls_FML_MasterBatch
        Dim typFML_MasterBatch As New cls_FML_MasterBatch
        Try
            Dim strSQL As String = ""


            strSQL = GetSQL_FML_MasterBatch(typConnection, sSearchClause)
            ' Populate reads only the first row, so a clause matching several master batches
            ' returns just one of them.
            typFML_MasterBatch = Populate_FML_MasterBatch(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            If typFML_MasterBatch.ID > 0 Then
                ' The sub-level flags are only filled when a row was found, as their queries need
                ' a real ID.
                SetSubLevelFlags(typFML_MasterBatch, typConnection)
            End If

            If bAlsoLoadBatchLines Then
                ' Lines are loaded even when nothing was found; for a zero ID LoadMasterBatchLines
                ' leaves an empty BatchLines array.
                LoadMasterBatchLines(typFML_MasterBatch, typConnection)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_MasterBatch
    End Function

    ''' <summary>
    ''' Calculates values from sub batch levels
    ''' </summary>
    ''' <param name="typMasterBatch"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks>
    ''' ATTENTION - The quantities could be subject to rounding errors if many batchcards planned against the batchcard
    ''' These need to be adjusted when actually being used like subs
    ''' </remarks>
    Private Shared Sub SetSubLevelFlags(ByRef typMasterBatch As cls_FML_MasterBatch, ByVal typConnection As clsConnectionVars)
        ' Fills the underscore fields that the update, cancel, delete and confirm paths read:
        ' baseline quantity and notes, parent card, child and topmost details, progressed-card
        ' flags, child card IDs and completions, and the forecast flag. Each query that fails is
        ' reported and leaves its field at the value it already had.
        Try
            Dim strSQL As String = ""
            Dim dstLevel As DataSet
            Dim strChildIDs As String = ""
            ' The loaded quantity and notes become the baseline that SaveBatches restores on
            ' failure and AddRegenerateMasterBatchNotes compares against.
            typMasterBatch._OrigQuantity = typMasterBatch.Quantity
            typMasterBatch._OrigNotes = typMasterBatch.Notes 'Used to return them to previous values and/or check if they have changes and are scheduled

            'Find the ParentBatchCardID
            'Find the Status of the MainBatchCard
            strSQL = "SELECT TOP 1 ParentBatchCardID FROM FML_BatchCard WHERE MasterBatchID = " & typMasterBatch.ID
            ' The parent is taken from whichever card of this master the query returns first.
            dstLevel = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstLevel)
                Case TrueFalseErrorType.False
                    typMasterBatch._ParentBatchCardID = dstLevel.Tables(0).Rows(0)("ParentBatchCardID")
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            'Does it have children?
            strSQL = "SELECT TOP 1 ID FROM FML_BatchCard WHERE ParentBatchCardID IN("
            strSQL &= "SELECT ID FROM FML_BatchCard WHERE MasterBatchID = " & typMasterBatch.ID
            strSQL &= ") AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ReturnTypes.ID)
            dstLevel = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstLevel)
                Case TrueFalseErrorType.False
                    typMasterBatch._HasChildren = True
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
            End Select

            ' The topmost batch number is only fetched when this master points at another master
            ' batch as its topmost.
            If typMasterBatch.TopMostMasterBatchID <> 0 And typMasterBatch.TopMostMasterBatchID <> typMasterBatch.ID Then
                strSQL = "SELECT TOP 1 BatchNumber FROM FML_MasterBatch WHERE ID = " & typMasterBatch.TopMostMasterBatchID
                dstLevel = typConnection.dbcConnector.GetDataSet(strSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dstLevel)
                    Case TrueFalseErrorType.False
                        typMasterBatch._TopMostMasterBatchNumber = dstLevel.Tables(0).Rows(0)("BatchNumber")
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select            
            End If

            '1 Does it have any childern that are not set to scheduled - i.e. that are not already us
            strSQL = "SELECT TOP 1 ID FROM FML_BatchCard WHERE StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ReturnTypes.ID)
            ' The flag is raised when any card of this master has a status other than entered,
            ' cancelled, forecast, proposed or forecast-proposed; delete and cancel refuse such a
            ' batch.
            If BatchCardExistNotScheduled(" AND MasterBatchID = " & typMasterBatch.ID, typConnection) Then
                typMasterBatch._MasterBatchLineNotScheduled = True
            End If
            ' The child ID list is cached on the object, and VB treats a Nothing string as equal
            ' to "", so an unset field also triggers the lookup.
            If typMasterBatch._ChildBatchCardIDs = "" Then
                GetAllChildBatchCardIDs(typMasterBatch.ID, strChildIDs, typConnection)
                typMasterBatch._ChildBatchCardIDs = strChildIDs
            Else 'we only move it out to avoid mutiple sql
                strChildIDs = typMasterBatch._ChildBatchCardIDs
            End If
            If strChildIDs <> "" Then

                '2 Does it have any childern that are not set to scheduled - i.e. that are not already us
                strSQL = "SELECT TOP 1 ID FROM FML_BatchCard WHERE StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ReturnTypes.ID)
                ' The same status test run across all descendant cards sets _ChildIsNotScheduled.
                If BatchCardExistNotScheduled(" AND ID IN(" & strChildIDs & ")", typConnection) Then
                    typMasterBatch._ChildIsNotScheduled = True
                End If

                typMasterBatch._ChildBatchCardIDs = strChildIDs
                ' The ID list already in hand is passed on so AnyChildrenHaveCompletions does not
                ' query it again.
                typMasterBatch._ChildHasAnyCompletions = AnyChildrenHaveCompletions(typMasterBatch.ID, typConnection, strChildIDs)
            End If

            clsBatchCard.GetParentDetails(typMasterBatch._ParentBatchCardID, typMasterBatch._ChildLevel, typMasterBatch._TopBatchNumber, typConnection)

            typMasterBatch._IsForecast = IsMasterBatchForecast(typMasterBatch.ID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' True when any of the given cards has a positive, non-reversed completion. Example: a card
    ''' with completions of 5 (reversed) and 3 counts, because the 3 alone gives a positive sum.
    ''' With no child IDs, or on a query failure, the result is False.
    ''' </summary>
    Public Shared Function AnyChildrenHaveCompletions(lMasterBatchID As Long, typConnection As clsConnectionVars, Optional sAllChildrenIDs As String = "") As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim strSQL As String = ""
            If sAllChildrenIDs = "" Then
                ' When no list is passed, it is fetched for the master batch; a master batch
                ' without children leaves it empty and skips the query.
                GetAllChildBatchCardIDs(lMasterBatchID, sAllChildrenIDs, typConnection)
            End If
            'We will check if they have any completions or calc to bring a partial back into line with issued parts
            If sAllChildrenIDs <> "" Then
                strSQL = " SELECT TOP 1 BC.ID FROM FML_BatchCard BC"
                strSQL &= " INNER JOIN"
                strSQL &= " ("
                strSQL &= " SELECT BatchCardID ,SUM(ActualQty) AS SumQty FROM FML_BatchCardCompletion "
                strSQL &= " WHERE(ActualQty > 0 And IsReversed = 0) AND BatchCardID IN (" & sAllChildrenIDs & ")"
                strSQL &= " GROUP BY BatchCardID "
                strSQL &= " ) AS BCC ON BCC.BatchCardID = BC.ID "
                strSQL &= " WHERE BC.ID IN (" & sAllChildrenIDs & ")"
                Dim dstBCPartsCalc As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dstBCPartsCalc)
                    Case TrueFalseErrorType.False
                        Return True
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' sWhere is appended after the status list and must therefore begin with AND. The result is
    ''' True when at least one matching card has a status outside the five listed.
    ''' </summary>
    Private Shared Function BatchCardExistNotScheduled(sWhere As String, typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT TOP 1 ID FROM FML_BatchCard WHERE StatusID NOT IN (" & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection, ReturnTypes.ID)
            strSQL &= ", " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ReturnTypes.ID)
            strSQL &= ", " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection, ReturnTypes.ID)
            strSQL &= ", " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Proposed, typConnection, ReturnTypes.ID)
            strSQL &= ", " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnection, ReturnTypes.ID)
            strSQL &= ") " & sWhere
            Dim dstBC As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstBC)
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    Private Shared Function IsMasterBatchForecast(ByVal lMasterBatchID As Long, typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            Dim lStatusID As Long
            ' The forecast state is read from whichever card of the master the query returns
            ' first.
            strSQL = "SELECT TOP 1 StatusID FROM FML_BatchCard WHERE MasterBatchID = " & lMasterBatchID
            Dim dstBC As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstBC)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    lStatusID = dstBC.Tables(0).Rows(0)("StatusID")
            End Select
            ' With no cards lStatusID stays 0, and that value is compared with the two forecast
            ' status IDs like any other.
            If lStatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection, ReturnTypes.ID) _
            Or lStatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnection, ReturnTypes.ID) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Checks whether any associated batch cards are locked
    ''' </summary>
    ''' <param name="typMasterBatch"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckChildBatchLocks(ByVal typMasterBatch As cls_FML_MasterBatch, lBatchLockID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' Returns False when any descendant card is locked, listing each card code with the user
        ' holding it, or when cards have picked stock and the user answers No to going on. A
        ' master batch without descendant cards passes at once. A failed lock query returns False,
        ' while a failed picked-stock query is reported and the check still passes.
        Try
            Dim strSQL As String = ""
            Dim strError As String = ""
            Dim strMsg As String = ""
            Dim dstLock As DataSet

            If typMasterBatch._ChildBatchCardIDs = String.Empty Then
                ' The ID list is written straight into the object's cache field, so later checks
                ' on the same object skip the query.
                GetAllChildBatchCardIDs(typMasterBatch.ID, typMasterBatch._ChildBatchCardIDs, typConnection)
            End If
            If typMasterBatch._ChildBatchCardIDs = String.Empty Then
                Return True
            End If
            strSQL = "SELECT ReferenceID, ReferenceCode "
            ' The user's Name is shown when UserName is blank.
            strSQL &= " , CASE WHEN [User].[UserName] = '' THEN [User].[Name] ELSE [User].[UserName] END AS UserName "
            strSQL &= " FROM RecordLock "
            strSQL &= " LEFT JOIN [User] ON [User].ID = RecordLock.UserID "
            strSQL &= " WHERE RefTypeID = " & lBatchLockID
            strSQL &= " AND ReferenceID IN ( " & typMasterBatch._ChildBatchCardIDs & ")"
            dstLock = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstLock)
                Case TrueFalseErrorType.False
                    strMsg = typConnection.chlHandler.GetMLMessage("stdLockedBy")
                    For Each drwLock As DataRow In dstLock.Tables(0).Rows
                        If strError <> "" Then strError &= vbNewLine
                        ' Each lock fills the stdLockedBy message with the card's reference code
                        ' and the user's name, one per line.
                        strError &= clsCommonFunctions.DoReplacements(strMsg, typConnection, {drwLock("ReferenceCode").ToString, drwLock("UserName").ToString})
                    Next
                    typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_RecordsLocked", MsgBoxStyle.Exclamation, {strError})
                    Return False
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True

            End Select

            strSQL = "SELECT * FROM ( " & vbNewLine
            strSQL &= " SELECT SUM(FML_BatchCardPartsUsed.PickedQty) AS QtyPicked, FML_BatchCard.BatchNumber "
            strSQL &= " FROM FML_BatchCardPartsUsed "
            strSQL &= " INNER JOIN FML_BatchCard ON FML_BatchCard.ID = FML_BatchCardPartsUsed.BatchCardID "
            strSQL &= " INNER JOIN Product ON Product.ID = FML_BatchCard.ProductID "
            strSQL &= " INNER JOIN Param AS P_ProdGroup ON P_ProdGroup.ID = Product.ProductGroupID "
            strSQL &= " WHERE FML_BatchCardPartsUsed.BatchCardID IN (" & typMasterBatch._ChildBatchCardIDs & ")"
            ' Only cards whose product group has both FlagField2 and FlagField4 at zero are
            ' counted for picked stock.
            strSQL &= " AND P_ProdGroup.FlagField2 = 0 AND P_ProdGroup.FlagField4 = 0 "
            strSQL &= " GROUP BY FML_BatchCard.ID, FML_BatchCard.BatchNumber " & vbNewLine
            strSQL &= ") AS Lines "
            ' Any non-zero picked sum counts, negative as well as positive, listed as one batch
            ' number per line.
            strSQL &= " WHERE QtyPicked <> 0 "
            dstLock = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstLock)
                Case TrueFalseErrorType.False
                    strError = String.Empty
                    For Each drwBTNU As DataRow In dstLock.Tables(0).Rows
                        If strError <> "" Then strError &= vbNewLine
                        strError &= drwBTNU("BatchNumber").ToString
                    Next

                    If typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_StockIssued", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, {strError}) = MsgBoxResult.No Then
                        Return False
                    End If

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True

            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds an empty lines dataset with the same columns that GetMasterBatchLines returns, so a
    ''' grid can be bound before any lines exist.
    ''' </summary>
    Public Shared Function InitialiseLinesDataset(ByVal typConnection As clsConnectionVars) As DataSet
        Dim dsetLines As New DataSet
        Try
            dsetLines.Tables.Add(New DataTable("Table"))
            With dsetLines.Tables(0)
                .Columns.Add(New DataColumn("ID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("ScheduledStartDate", GetType(System.DateTime)))
                .Columns.Add(New DataColumn("ScheduledStartTime", GetType(System.DateTime)))
                .Columns.Add(New DataColumn("ScheduledEndDate", GetType(System.DateTime)))
                .Columns.Add(New DataColumn("ScheduledEndTime", GetType(System.DateTime)))
                .Columns.Add(New DataColumn("Quantity", GetType(System.Decimal)))
                .Columns.Add(New DataColumn("BelowMinFlag", GetType(System.Int32)))
                .Columns.Add(New DataColumn("StatusID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("QtyCompleted", GetType(System.Decimal)))
            End With
            gcmlFunction.SetDefault(dsetLines, "")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dsetLines
    End Function
    ''' <summary>
    ''' The start date and start time columns both come from ScheduledDate, the end ones from
    ''' ScheduledEndDate, and BelowMinFlag is always 0 here. An empty result is still returned as a
    ''' dataset, while a query error returns Nothing.
    ''' </summary>
    Public Shared Function GetMasterBatchLines(ByVal lMasterBatchID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT ID"
            strSQL &= " , ScheduledDate AS ScheduledStartDate, ScheduledDate AS ScheduledStartTime "
            strSQL &= " , ScheduledEndDate, ScheduledEndDate AS ScheduledEndTime "
            strSQL &= " , Quantity "
            strSQL &= " , 0 AS BelowMinFlag "
            strSQL &= " , StatusID "
            strSQL &= " , QtyCompleted "
            strSQL &= " FROM FML_BatchCard WHERE MasterBatchID = " & lMasterBatchID
            strSQL &= " AND FML_BatchCard.StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ReturnTypes.ID)
            Dim dstLines As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstLines)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return Nothing
                Case Else
                    Return dstLines
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Declared without a return type, so the Boolean result comes back as an Object. BatchLines is
    ''' cleared first, so on a query error the batch has no lines and the result is False. A zero ID
    ''' returns True with an empty array.
    ''' </summary>
    Public Shared Function LoadMasterBatchLines(ByVal typMasterBatch As cls_FML_MasterBatch, ByVal typConnection As clsConnectionVars)
        Dim bPassedEdits As Boolean = False
        Try
            Dim dstLines As DataSet
            Dim strSQL As String = ""
            typMasterBatch.BatchLines = {}
            If typMasterBatch.ID = 0 Then
                Return True
            End If
            strSQL = " SELECT ID FROM FML_BatchCard "
            strSQL &= " WHERE MasterBatchID = " & typMasterBatch.ID
            strSQL &= " AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ReturnTypes.ID)
            dstLines = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstLines)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    bPassedEdits = True
                Case TrueFalseErrorType.False
                    For Each dvr As DataRowView In dstLines.Tables(0).DefaultView
                        ' Each card is loaded separately and the array grows by one with ReDim
                        ' Preserve. Example: three rows make the array one, then two, then three
                        ' cards long, in the order the query returned them.
                        Dim typBatchCard As cls_FML_BatchCard = clsBatchCard.GetFML_BatchCard(dvr("ID"), typConnection, True)
                        ReDim Preserve typMasterBatch.BatchLines(typMasterBatch.BatchLines.Length)
                        typMasterBatch.BatchLines(typMasterBatch.BatchLines.Length - 1) = typBatchCard
                    Next
                    bPassedEdits = True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bPassedEdits
    End Function

    Public Shared Function DeleteMasterBatch(lMasterBatchID As Long, _
                                             lExpectedStatusID As Long, _
                                             bPromptToDeleteSchedules As Boolean, _
                                             typConnection As clsConnectionVars, _
                                             Optional ByRef prgProgressBar As System.Windows.Forms.ProgressBar = Nothing, _
                                             Optional ByRef lblProgress As System.Windows.Forms.Label = Nothing) As Boolean
        Dim bReturn As Boolean
        Try
            ' Checks run before the transaction. A batch whose status is no longer the one the
            ' caller expected (when it gives one), with a card past the entered and forecast
            ' states, or one that is locked, cannot be deleted, and its schedules must be cleared
            ' first (ClearSchedules may prompt). The row delete, the orphan repair and the
            ' cancelling of every card then share one transaction, so any failure rolls all of
            ' them back.
            Dim typMasterBatch As cls_FML_MasterBatch = clsMasterBatch.GetFML_MasterBatch(lMasterBatchID, typConnection)
            Dim dstBatchCards As DataSet
            Dim strError As String = ""
            Dim strSQL As String = ""

            '#0 Has another person got this one in the meantime ?
            If lExpectedStatusID <> 0 AndAlso typMasterBatch.StatusID <> lExpectedStatusID Then ' The record has recently changed
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_1", MsgBoxStyle.Exclamation) 'Cannot complete this action as another user has already amended this record
                Return False
            End If

            '#1 Are any batch lines scheduled ?
            If typMasterBatch._MasterBatchLineNotScheduled Then
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_2", MsgBoxStyle.Exclamation)  'Cannot complete this action as at least one sub-batch is used on this planning
                Return False
            End If

            '#2 Does the record have any locks on it ?
            Dim lLockID As Long = Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, 155, SearchParam_SortByTypes.ID))
            ' Any answer from CheckLock other than False, locked or failed, blocks the delete and
            ' shows the lock details gathered in strError.
            If clsRecordLock.CheckLock(lLockID, lMasterBatchID, False, typConnection, strError, "", 0) <> TrueFalseErrorType.False Then
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_3", MsgBoxStyle.Exclamation, {strError})  'Cannot cancel this batch as %% is using it
                Return False
            End If

            '#3 Check if the master batch has any schedules -- DO NOT PASS IN ANY OTHER PLANNING TABLES ( CO )
            Dim typMasterBatchP As New clsMasterBatchPlanning(eBatchSchedulingContents.MasterBatchLevel, typConnection)
            typMasterBatchP.MasterBatchID = lMasterBatchID
            ' Schedules are cleared before the transaction is opened, so they stay cleared even if
            ' the delete later rolls back.
            If Not typMasterBatchP.ClearSchedules(bPromptToDeleteSchedules, typConnection) Then
                Return False
            End If

            '#4 Are any child Batch Cards in progress work on ?
            strSQL = "SELECT ID FROM FML_BatchCard WHERE MasterBatchID = " & lMasterBatchID
            strSQL &= " AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ReturnTypes.ID)
            ' The card IDs are read before the transaction, and the same list is cancelled after
            ' the row is gone.
            dstBatchCards = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstBatchCards)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case Else
            End Select

            bReturn = typConnection.dbcConnector.BeginTransaction

            '#5 Delete the record
            If bReturn Then
                ' The delete SQL also resets the topmost ID of any master batch left pointing at
                ' this one.
                strSQL = GetSQL_Delete_FML_MasterBatch(lMasterBatchID, typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            '#6 Cancel all the batch cards underneath
            If bReturn Then
                If Not prgProgressBar Is Nothing Then
                    prgProgressBar.Visible = True
                    prgProgressBar.Minimum = 0
                    prgProgressBar.Maximum = dstBatchCards.Tables(0).Rows.Count
                    prgProgressBar.Value = 0
                    prgProgressBar.Invalidate()
                    prgProgressBar.Update()

                    If Not lblProgress Is Nothing Then
                        lblProgress.Visible = True
                        lblProgress.Text = "Cleaning up Batch cards..."
                        lblProgress.Invalidate()
                        lblProgress.Update()
                    End If
                End If

                For i As Integer = 0 To dstBatchCards.Tables(0).Rows.Count - 1
                    ' The first card that cannot be cancelled stops the loop, and the rollback
                    ' below undoes the delete and every earlier cancellation.
                    bReturn = clsBatchCard.CancelBatchCard(dstBatchCards.Tables(0).Rows(i)("ID"), True, typConnection, True, 0, prgProgressBar, lblProgress, False)
                    If Not bReturn Then Exit For

                    If Not prgProgressBar Is Nothing AndAlso dstBatchCards.Tables(0).Rows.Count > 1 Then
                        prgProgressBar.Maximum = dstBatchCards.Tables(0).Rows.Count
                        prgProgressBar.Value = i
                        prgProgressBar.Invalidate()
                        prgProgressBar.Update()
                    End If
                Next i
                If Not prgProgressBar Is Nothing Then
                    prgProgressBar.Visible = False
                End If

                If Not lblProgress Is Nothing Then
                    lblProgress.Visible = False
                End If
            End If

            '#7 close the transaction
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction
                If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Works like DeleteMasterBatch but keeps the row and sets its status to Cancelled, refuses a
    ''' batch that is already cancelled, and prompts about schedules by default. The status change
    ''' and the cancelling of every card share one transaction.
    ''' </summary>
    Public Shared Function CancelMasterBatch(lMasterBatchID As Long, _
                                             lExpectedStatusID As Long, _
                                             typConnection As clsConnectionVars, _
                                             Optional bPromptToDeleteSchedules As Boolean = True, _
                                             Optional ByRef prgProgressBar As System.Windows.Forms.ProgressBar = Nothing, _
                                             Optional ByRef lblProgress As System.Windows.Forms.Label = Nothing) As Boolean
        Dim bReturn As Boolean
        Try
            Dim typMasterBatch As cls_FML_MasterBatch = clsMasterBatch.GetFML_MasterBatch(lMasterBatchID, typConnection, False)
            Dim strError As String = ""
            Dim strSQL As String = ""

            '#1 Has another person got this one in the meantime ?
            If lExpectedStatusID <> 0 AndAlso typMasterBatch.StatusID <> lExpectedStatusID Then ' The record has recently changed
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_1", MsgBoxStyle.Exclamation) 'Cannot complete this action as another user has already amended this record
                Return False
            End If

            '#2 Is the master batch already cancelled?
            If typMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Cancelled, ReturnTypes.NumField1, False) Then ' The record has recently changed
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_4", MsgBoxStyle.Exclamation) 'Cannot cancel this batch as another user has already amended this record
                Return False
            End If

            '#3 Are any batch lines scheduled ?
            If typMasterBatch._MasterBatchLineNotScheduled Then
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_2", MsgBoxStyle.Exclamation)  'Cannot complete this action as at least one sub-batch is used on this planning
                Return False
            End If

            '#4 Does the record have any locks on it ?
            Dim lLockID As Long = Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, 155, SearchParam_SortByTypes.ID))
            If clsRecordLock.CheckLock(lLockID, lMasterBatchID, False, typConnection, strError, "", 0) <> TrueFalseErrorType.False Then
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_3", MsgBoxStyle.Exclamation, {strError})  'Cannot cancel this batch as %% is using it
                Return False
            End If

            '#5 Check if the master batch has any schedules -- DO NOT PASS IN ANY OTHER PLANNING TABLES ( CO )
            Dim typMasterBatchP As New clsMasterBatchPlanning(eBatchSchedulingContents.MasterBatchLevel, typConnection)
            typMasterBatchP.MasterBatchID = lMasterBatchID
            If Not typMasterBatchP.ClearSchedules(bPromptToDeleteSchedules, typConnection) Then
                Return False
            End If

            '#4 Are any child Batch Cards in progress work on ?
            strSQL = "SELECT ID FROM FML_BatchCard WHERE MasterBatchID = " & lMasterBatchID
            strSQL &= " AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ReturnTypes.ID)
            Dim dstBatchCards As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstBatchCards)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case Else
            End Select

            bReturn = typConnection.dbcConnector.BeginTransaction
            If bReturn Then
                strSQL = GetSQL_UpdateMasterBatchStatus(lMasterBatchID, eMasterBatchStatus.Cancelled, typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If
            If bReturn Then
                For i As Integer = 0 To dstBatchCards.Tables(0).Rows.Count - 1
                    ' The first card that cannot be cancelled stops the loop, and the status
                    ' change is then rolled back with the earlier cancellations.
                    bReturn = clsBatchCard.CancelBatchCard(dstBatchCards.Tables(0).Rows(i)("ID"), True, typConnection, False, 0, prgProgressBar, lblProgress, False)
                    If Not bReturn Then Exit For
                Next
            End If

            ' The progress controls are hidden before the commit, whether the cancel succeeded or
            ' not.
            If Not prgProgressBar Is Nothing Then
                prgProgressBar.Visible = False
            End If
            If Not lblProgress Is Nothing Then
                lblProgress.Visible = False
            End If

            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function


    ''' <summary>
    ''' Turns a forecast master batch into a scheduled one and confirms each of its cards in one
    ''' transaction. Only a batch still in Forecast status can be confirmed, and unless
    ''' bCheckForTopLevel is False, only one that does not hang under a parent batch card.
    ''' </summary>
    Public Shared Function ConfirmMasterBatch(lMasterBatchID As Long, typConnection As clsConnectionVars, Optional bCheckForTopLevel As Boolean = True) As Boolean
        Dim bReturn As Boolean
        Try
            Dim typMasterBatch As cls_FML_MasterBatch = clsMasterBatch.GetFML_MasterBatch(lMasterBatchID, typConnection, False)
            Dim strSQL As String = ""

            If typMasterBatch.StatusID <> clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Forecast, ReturnTypes.NumField1, False) Then ' The record has recently changed
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_5", MsgBoxStyle.Exclamation) 'Cannot confirm forecast on status other than Forecast
                Return False
            End If

            If bCheckForTopLevel AndAlso typMasterBatch._ParentBatchCardID > 0 Then  'Make sure that we are calling this function frfom teh top most batch card id
                Dim objBatchCard As New clsBatchCard
                Dim strCode As String = ""
                Dim strDescription As String = ""
                ' The parent card's code is looked up so the message can name the card from which
                ' the confirmation must be started.
                objBatchCard.GetDetails(typMasterBatch._ParentBatchCardID, strCode, strDescription, "", "", eSearchField.ID, typConnection.chlHandler)
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_6", MsgBoxStyle.Exclamation, {strCode})  'Call function from lowest level batch card %%
                Return False
            End If

            Dim dstBC As DataSet
            strSQL = "SELECT ID FROM FML_BatchCard WHERE MasterBatchID = " & lMasterBatchID
            strSQL &= " AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ReturnTypes.ID)
            dstBC = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstBC)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case Else
            End Select


            bReturn = typConnection.dbcConnector.BeginTransaction
            'we are confirming so update master batch status
            If bReturn Then
                strSQL = GetSQL_UpdateMasterBatchStatus(lMasterBatchID, eMasterBatchStatus.Scheduled, typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            'we are changing foecast batch cards so update them to confirmed
            If bReturn Then
                For i As Integer = 0 To dstBC.Tables(0).Rows.Count - 1
                    ' The first card that fails to confirm stops the loop, and the master status
                    ' change is rolled back with it.
                    bReturn = clsBatchCard.ConfirmForecast(dstBC.Tables(0).Rows(i)("ID"), typConnection, True, True)
                    If Not bReturn Then Exit For
                Next
            End If

            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            Else
                ' The commit runs only after the status change and every card confirmation
                ' succeeded.
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

#End Region

    ''' <summary>
    ''' Looks a master batch up by ID, by batch number or by formula description, and fills all
    ''' three ByRef outputs. Any search other than by ID asks for two rows, so a non-unique batch
    ''' number or description is detected and returns False instead of an arbitrary match.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, _
                               ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, _
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Dim bMethodReturnValue As Boolean
        Try
            Dim strSQL As String
            strSQL = ""
            strSQL = strSQL & " SELECT "
            If eSearch <> eSearchField.ID Then
                strSQL &= " TOP 2 "
            End If
            strSQL &= "  [FML_MasterBatch].[ID] "
            strSQL &= "  , [FML_MasterBatch].[BatchNumber] "
            strSQL &= "  , [FML_Formula].[Description]"
            strSQL = strSQL & " FROM "
            strSQL = strSQL & "   FML_MasterBatch "
            ' The left join keeps master batches without a formula, whose description then comes
            ' back as null.
            strSQL = strSQL & "   LEFT JOIN [FML_Formula] ON FML_MasterBatch.FormulaID = FML_Formula.ID "

            If eSearch = eSearchField.ID Then
                strSQL = strSQL & " WHERE [FML_MasterBatch].[ID] = " & lID
            Else
                strSQL = strSQL & " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        strSQL = strSQL & " [FML_MasterBatch].[BatchNumber] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                        GoTo NoWhereClause
                    Case eSearchField.Description
                        strSQL = strSQL & " [FML_Formula].[Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                        GoTo NoWhereClause
                End Select
NoWhereClause:
            End If
            Dim dstDetails As DataSet

            dstDetails = chlHandler.DatabaseObject.GetDataSet(strSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstDetails)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two matching rows mean the code or description is ambiguous, so False is
                    ' returned and the outputs keep their incoming values.
                    If dstDetails.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    sCode = dstDetails.Tables(0).Rows(0)("BatchNumber")
                    ' ToString turns a null description into an empty string, while the batch
                    ' number is assigned directly.
                    sDescription = dstDetails.Tables(0).Rows(0)("Description").ToString
                    lID = dstDetails.Tables(0).Rows(0)("ID")
                    bMethodReturnValue = True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bMethodReturnValue
    End Function

End Class
