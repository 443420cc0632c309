Imports DBConnector

''' <summary>
''' Implements iGetDetails so a text box can resolve a pick job by ID or PickNumber through the
''' instance method GetDetails; every other member is Shared and takes the connection object
''' explicitly.
''' </summary>
Public Class clsBatchPickJob
    Implements AdvancedTextBox.iGetDetails

#Region "CLS_FML_BatchPickJob"
    ''' <summary>
    ''' Maps one row of a dataset read with the column list from GetSQL_FML_BatchPickJob onto a new
    ''' pick job object; lRow picks the row and defaults to the first.
    ''' </summary>
    Public Shared Function Populate_FML_BatchPickJob(ByVal dtsDataset As DataSet, _
                           ByVal typConnection As clsConnectionVars, _
                           Optional ByVal lRow As Long = 0) As cls_FML_BatchPickJob
        Dim typFML_BatchPickJob As New cls_FML_BatchPickJob
        Try

            ' Empty and error results both leave the method with the new, unfilled object (an
            ' error is reported first), so callers such as CancelBatchPickJob and
            ' ValidateReversePick treat ID = 0 as not found rather than checking for Nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select

            ' Only PickDate, EnteredDate and LastUpdated are guarded against DBNull; every other
            ' numeric column must hold a value, otherwise its conversion throws into the Catch and
            ' the object is returned filled only up to that column.
            With dtsDataset.Tables(0).Rows(lRow)
                typFML_BatchPickJob.ID = CLng(.Item("ID"))
                typFML_BatchPickJob.PickNumber = .Item("PickNumber").ToString
                typFML_BatchPickJob.BatchCardID = CLng(.Item("BatchCardID"))
                typFML_BatchPickJob.Notes = .Item("Notes").ToString
                ' A NULL date leaves the property at whatever value the new object already holds.
                If Not IsDBNull(.Item("PickDate")) Then
                    typFML_BatchPickJob.PickDate = CDate(.Item("PickDate"))
                End If
                typFML_BatchPickJob.EnteredByID = CLng(.Item("EnteredByID"))
                If Not IsDBNull(.Item("EnteredDate")) Then
                    typFML_BatchPickJob.EnteredDate = CDate(.Item("EnteredDate"))
                End If
                If Not IsDBNull(.Item("LastUpdated")) Then
                    typFML_BatchPickJob.LastUpdated = CDate(.Item("LastUpdated"))
                End If
                typFML_BatchPickJob.LastUserID = CLng(.Item("LastUserID"))
                typFML_BatchPickJob.WarehouseID = CLng(.Item("WarehouseID"))
                typFML_BatchPickJob.StatusID = CLng(.Item("StatusID"))
                typFML_BatchPickJob.PickQty = CDbl(.Item("PickQty"))
                typFML_BatchPickJob.OutstandingFlag = CInt(.Item("OutstandingFlag"))
                typFML_BatchPickJob.IssueNo = CInt(.Item("IssueNo"))
                typFML_BatchPickJob.IsReversalFlag = CInt(.Item("IsReversalFlag"))
            End With

        Catch ex As Exception
            ' Errors are reported and swallowed; the caller still receives an object, never
            ' Nothing.
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' A single return point serves the empty, error and success paths alike.
        Return typFML_BatchPickJob

    End Function

    ''' <summary>
    ''' Rewrites an existing pick job and everything hanging off it inside a transaction this method
    ''' owns. Each step runs only if all earlier steps returned True, so the first failure skips the
    ''' rest and lands in the rollback at the end. bIsIssue turns on the stock issue and the
    ''' pending-job step and makes UpdateBatchCard record parts used; bAllowNegative is handed only
    ''' to IssueStock.
    ''' </summary>
    Public Shared Function UpdateFML_BatchPickJob(ByVal typFML_BatchPickJob As cls_FML_BatchPickJob,
                                                  ByVal bIsIssue As Boolean,
                                                  ByVal bAllowNegative As Boolean,
                                                  ByVal typConnection As clsConnectionVars) As Boolean

        UpdateFML_BatchPickJob = False
        Try
            Dim sSQL As String = ""

            ' The UPDATE text is built before the transaction starts; if building fails the string
            ' holds the LogCriticalError call instead, and that is what gets executed.
            sSQL = GetSQL_Update_FML_BatchPickJob(typFML_BatchPickJob, typConnection)

            ' The function's own name doubles as the running success flag that every later If
            ' tests.
            UpdateFML_BatchPickJob = typConnection.dbcConnector.BeginTransaction()
            If UpdateFML_BatchPickJob Then
                UpdateFML_BatchPickJob = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If UpdateFML_BatchPickJob Then
                ' Finished products are saved before the lines, and the lines before the stock
                ' issue, because IssueStock builds its stock transactions from the job's lines.
                UpdateFML_BatchPickJob = clsBatchPickJobFinProd.SaveFinProducts(typFML_BatchPickJob, typConnection)
            End If
            If UpdateFML_BatchPickJob Then
                UpdateFML_BatchPickJob = clsBatchPickJobLine.SaveBatchPickJobLines(typFML_BatchPickJob, typConnection, bIsIssue)
            End If
            ' Stock only moves when the save is an issue; a plain save keeps the lines but leaves
            ' bin stock untouched.
            If UpdateFML_BatchPickJob And bIsIssue Then
                UpdateFML_BatchPickJob = IssueStock(typFML_BatchPickJob, bAllowNegative, typConnection)
            End If
            If UpdateFML_BatchPickJob Then
                ' Always False for bIsReverse here, so the batch card's picked quantities only
                ' rise on this path.
                UpdateFML_BatchPickJob = UpdateBatchCard(typFML_BatchPickJob, bIsIssue, False, typConnection)
            End If
            ' A pending job is only created on an issue and only when the job asks for one through
            ' _CreateNewJob; it is inserted inside this same transaction, so a failure there also
            ' undoes the issue.
            If UpdateFML_BatchPickJob And typFML_BatchPickJob._CreateNewJob And bIsIssue Then
                UpdateFML_BatchPickJob = CreatePendingJob(typFML_BatchPickJob, typConnection)
            End If
            ' Package numbers are pre-allocated last, after the batch card has been updated, and
            ' only when _ReservePackageNumbers is set.
            If UpdateFML_BatchPickJob And typFML_BatchPickJob._ReservePackageNumbers Then
                UpdateFML_BatchPickJob = clsBatchCard.PreAllocatePackages(typFML_BatchPickJob, typConnection)
            End If
            If UpdateFML_BatchPickJob Then
                UpdateFML_BatchPickJob = typConnection.dbcConnector.CommitTransaction()
            End If
            ' On any failure the whole transaction is rolled back; the connector's stored error is
            ' shown once and cleared so it does not resurface in a later call.
            If Not UpdateFML_BatchPickJob Then
                typConnection.dbcConnector.RollbackTransaction()
                If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            ' An exception always rolls back, since this method always opened the transaction
            ' itself.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return UpdateFML_BatchPickJob

    End Function


    ''' <summary>
    ''' Inserts a new pick job, then runs the same save chain as UpdateFML_BatchPickJob plus a
    ''' commitment rollback and reapply bracket. With bWithinTxn True the method neither begins,
    ''' commits nor rolls back, so the caller's open transaction decides the outcome;
    ''' CreatePendingJob and CreateBatchCardPickJob call it this way. On failure in that mode
    ''' nothing is reported here, and the caller must roll back.
    ''' </summary>
    Public Shared Function InsertFML_BatchPickJob(ByVal typFML_BatchPickJob As cls_FML_BatchPickJob,
                                                  ByVal bIsIssue As Boolean,
                                                  ByVal bAllowNegative As Boolean,
                                                  ByVal typConnection As clsConnectionVars,
                                                  Optional ByVal bWithinTxn As Boolean = False) As Boolean

        InsertFML_BatchPickJob = False
        Try
            Dim sSQL As String = ""

            'Generate a Pick Number
            sSQL = "DECLARE @PickNumber AS NVarchar(20) " & vbNewLine
            ' The pick number is computed in SQL inside the same batch as the INSERT:
            ' GenerateNumber supplies an expression that yields the next BATCH_PICK_JOB number,
            ' prefixed with the batch number and a dash, and the result is held in @PickNumber for
            ' the INSERT to use.
            sSQL &= "SET @PickNumber = (" &
                clsCommonFunctions.GenerateNumber(typConnection,
                               "BATCH_PICK_JOB",
                               typFML_BatchPickJob._BatchNumber & "-",
                               "", False, "", 0, False) & " )" & vbNewLine

            ' Appends the INSERT batch, which declares and computes @IssueNo and reads
            ' @PickNumber, so both SQL parts must be executed together as one batch.
            sSQL &= GetSQL_Insert_FML_BatchPickJob(typFML_BatchPickJob, typConnection)

            ' When nested, the success flag starts at True so the remaining chain runs inside the
            ' caller's transaction.
            If Not bWithinTxn Then
                InsertFML_BatchPickJob = typConnection.dbcConnector.BeginTransaction()
            Else
                InsertFML_BatchPickJob = True
            End If
            If InsertFML_BatchPickJob Then
                InsertFML_BatchPickJob = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If InsertFML_BatchPickJob Then
                ' The new key is read from the connector right after the batch holding the INSERT
                ' and written back onto the object, so the caller (for example CreatePendingJob
                ' and CreateBatchCardPickJob) can read it afterwards.
                typFML_BatchPickJob.ID = typConnection.dbcConnector.Identity()
            End If
            If InsertFML_BatchPickJob Then
                ' IssueNo was computed server-side in the INSERT batch, so it is read back here;
                ' UpdateBatchCard later stamps it onto every parts-used record so usage can be
                ' traced to this issue.
                sSQL = "SELECT ID, IssueNo FROM FML_BatchPickJob WHERE ID = " & CStr(typFML_BatchPickJob.ID)
                Dim dtsPickJob As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPickJob)
                    ' If the row cannot be found again, IssueNo keeps its in-memory value and the
                    ' save still goes on as successful.
                    Case TrueFalseErrorType.True
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        InsertFML_BatchPickJob = False
                    Case TrueFalseErrorType.False
                        typFML_BatchPickJob.IssueNo = CInt(dtsPickJob.Tables(0).Rows(0).Item("IssueNo"))
                End Select
            End If
            If InsertFML_BatchPickJob Then
                InsertFML_BatchPickJob = clsBatchPickJobFinProd.SaveFinProducts(typFML_BatchPickJob, typConnection)
            End If
            If InsertFML_BatchPickJob Then
                InsertFML_BatchPickJob = clsBatchPickJobLine.SaveBatchPickJobLines(typFML_BatchPickJob, typConnection, bIsIssue)
            End If
            If InsertFML_BatchPickJob And bIsIssue Then
                InsertFML_BatchPickJob = IssueStock(typFML_BatchPickJob, bAllowNegative, typConnection)
            End If
            ' For reversals, or for jobs built without an outstanding-items view, the batch card's
            ' commitments are rolled back before the batch card update and reapplied after it;
            ' CreateBatchCardPickJob always sets _dtvOutstanding, so the jobs it generates skip
            ' this bracket.
            If InsertFML_BatchPickJob And (typFML_BatchPickJob.IsReversalFlag = YesNoType.Yes _
                Or typFML_BatchPickJob._dtvOutstanding Is Nothing) Then
                InsertFML_BatchPickJob = clsBatchCard.RollbackCommitments(typFML_BatchPickJob.BatchCardID, typFML_BatchPickJob.WarehouseID, False, typConnection)
            End If
            If InsertFML_BatchPickJob Then
                InsertFML_BatchPickJob = UpdateBatchCard(typFML_BatchPickJob, bIsIssue, False, typConnection)
            End If
            If InsertFML_BatchPickJob And (typFML_BatchPickJob.IsReversalFlag = YesNoType.Yes _
                Or typFML_BatchPickJob._dtvOutstanding Is Nothing) Then
                ' Reapplying after UpdateBatchCard lets the recalculated commitments see the new
                ' picked quantities.
                InsertFML_BatchPickJob = clsBatchCard.ReApplyCommittments(typFML_BatchPickJob.BatchCardID, False, typFML_BatchPickJob.WarehouseID, typConnection)
                If InsertFML_BatchPickJob Then
                    'And update the quantity on order on batch card completions
                    sSQL = clsBatchCardCompletion.GetSQL_UpdateOnOrderQty(typFML_BatchPickJob.BatchCardID, False, typConnection)
                    ' Both on-order updates are concatenated into one batch and executed together,
                    ' the completions first and then the batch card products.
                    sSQL &= clsBatchCardProduct.GetSQL_UpdateOnOrderQty(typFML_BatchPickJob.BatchCardID, False, typConnection)
                    InsertFML_BatchPickJob = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If
            ' Same guard as in UpdateFML_BatchPickJob: pending jobs come only from issues that ask
            ' for one.
            If InsertFML_BatchPickJob And typFML_BatchPickJob._CreateNewJob And bIsIssue Then
                InsertFML_BatchPickJob = CreatePendingJob(typFML_BatchPickJob, typConnection)
            End If
            If InsertFML_BatchPickJob And typFML_BatchPickJob._ReservePackageNumbers Then
                InsertFML_BatchPickJob = clsBatchCard.PreAllocatePackages(typFML_BatchPickJob, typConnection)
            End If
            ' Commit and rollback happen only when this call opened the transaction; a nested call
            ' leaves both to its caller.
            If Not bWithinTxn Then
                If InsertFML_BatchPickJob Then
                    InsertFML_BatchPickJob = typConnection.dbcConnector.CommitTransaction()
                End If
                If Not InsertFML_BatchPickJob Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                        typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        typConnection.dbcConnector.ClearErrorException()
                    End If
                End If
            End If

        Catch ex As Exception
            ' In nested mode the exception is reported but the transaction is left open for the
            ' caller to roll back.
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return InsertFML_BatchPickJob

    End Function

    ''' <summary>
    ''' Builds a follow-on pick job from whatever an issue could not fill and inserts it inside the
    ''' caller's open transaction. Lines with no PendingQty are dropped; each remaining line becomes
    ''' a line for exactly its pending amount. Example: a line needing 10 with 6 picked and
    ''' PendingQty 4 becomes a new line with NeededQty and Quantity 4. The new job's ID is stored on
    ''' the original as _PendingJobID.
    ''' </summary>
    Private Shared Function CreatePendingJob(ByVal typBatchPickJob As cls_FML_BatchPickJob,
                                             ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim iLoop1 As Integer
            Dim iLoop2 As Integer
            Dim typPendingBatchPickJob As cls_FML_BatchPickJob
            Dim lstPickLinesToRemove As New List(Of cls_FML_BatchPickJobLine)
            Dim lstBatchBinLinesToRemove As New List(Of cls_FML_BatchPickJobBatchBin)

            ' The pending job starts from a clone of the issued job, so header fields such as
            ' BatchCardID, WarehouseID and _BatchNumber carry over; the edits below are made to
            ' the clone only.
            typPendingBatchPickJob = typBatchPickJob.Clone(typConnection)

            ' Clearing _CreateNewJob and resetting the status to PickGenerated makes the clone a
            ' fresh, unissued job; together with bIsIssue False on the insert below, the nested
            ' insert never creates a further pending job.
            typPendingBatchPickJob._CreateNewJob = False
            typPendingBatchPickJob.StatusID = clsParamVar.GetID(typConnection, "BATCH_PICK_JOB_STATUS", eBatchPickJobStatus.PickGenerated)

            For iLoop1 = 0 To typPendingBatchPickJob.PickJobLines.Count - 1
                With typPendingBatchPickJob.PickJobLines(iLoop1)
                    ' Lines are only collected here and removed after the loop, because removing
                    ' from PickJobLines while indexing through it would shift the remaining items
                    ' and skip some.
                    If .PendingQty = 0 Then
                        lstPickLinesToRemove.Add(typPendingBatchPickJob.PickJobLines(iLoop1))
                    Else
                        'We have a pending quantity so we should create a new pending job from this line
                        .NeededQty = .PendingQty
                        .Quantity = .PendingQty
                        .PendingQty = 0
                        'Check the bin lines- were any completely used?
                        For iLoop2 = 0 To .BatchBinLines.Count - 1
                            If .BatchBinLines(iLoop2).PendingQty = 0 Then
                                lstBatchBinLinesToRemove.Add(.BatchBinLines(iLoop2))
                            Else
                                'A bin line was only partially used- we should then also adjust the quantity that was not fully used on any bin lines
                                .BatchBinLines(iLoop2).Quantity = .BatchBinLines(iLoop2).PendingQty
                                .BatchBinLines(iLoop2).PendingQty = 0
                            End If
                        Next
                        ' Removal of the collected bin lines happens per pick line, and the list
                        ' is cleared so it only ever holds bins of the current line.
                        For iLoop2 = 0 To lstBatchBinLinesToRemove.Count - 1
                            .BatchBinLines.Remove(lstBatchBinLinesToRemove(iLoop2))
                        Next
                        lstBatchBinLinesToRemove.Clear()
                    End If
                End With
            Next
            ' The pick lines with nothing pending are removed only once every line has been
            ' examined.
            For iLoop1 = 0 To lstPickLinesToRemove.Count - 1
                typPendingBatchPickJob.PickJobLines.Remove(lstPickLinesToRemove(iLoop1))
            Next
            lstPickLinesToRemove.Clear()
            ' Inserted as a non-issue job that cannot go negative and runs within the caller's
            ' transaction (bWithinTxn True), so the issue and its pending job commit or roll back
            ' together.
            If InsertFML_BatchPickJob(typPendingBatchPickJob, False, False, typConnection, True) Then
                'Link the pick job to the batch card
                typBatchPickJob._PendingJobID = typPendingBatchPickJob.ID
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    Public Shared Function GetSQL_Insert_FML_BatchPickJob(ByVal typFML_BatchPickJob As cls_FML_BatchPickJob,
                                                          ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_FML_BatchPickJob = ""
        Try
            With typFML_BatchPickJob
                GetSQL_Insert_FML_BatchPickJob = "DECLARE @IssueNo AS Int " & vbNewLine
                ' The integer flag is tested as a Boolean, so any non-zero IsReversalFlag takes
                ' this branch and keeps the job's existing IssueNo instead of drawing a new one.
                If typFML_BatchPickJob.IsReversalFlag Then
                    'If we are re-inserting a reversal this will already have a value 
                    'so we just need to set it to the variable
                    GetSQL_Insert_FML_BatchPickJob &= " SET @IssueNo = " & typFML_BatchPickJob.IssueNo & vbNewLine
                Else
                    'Calculate the Issue number to store against the line and any stock issues.
                    'Retrieve the highest IssueNo recorded against this batch card
                    GetSQL_Insert_FML_BatchPickJob &= " SET @IssueNo = (SELECT MAX(IssueNo) FROM FML_BatchPickJob WHERE BatchCardID = " & typFML_BatchPickJob.BatchCardID & ")" & vbNewLine
                    'if no rows exist set the value to zero
                    GetSQL_Insert_FML_BatchPickJob &= " IF @IssueNo IS NULL SET @IssueNo = 0 " & vbNewLine
                    'Increment the value by one
                    GetSQL_Insert_FML_BatchPickJob &= " SET @IssueNo = @IssueNo + 1 " & vbNewLine
                End If
                ' IssueNo is the next number per batch card: with existing jobs numbered 1, 2 and
                ' 3 on a card, MAX gives 3 and the new job gets 4; with none, MAX is NULL, becomes
                ' 0 and the first job gets 1.
                GetSQL_Insert_FML_BatchPickJob &= " INSERT INTO [FML_BatchPickJob] "
                GetSQL_Insert_FML_BatchPickJob &= " ( "
                GetSQL_Insert_FML_BatchPickJob &= "  [PickNumber] "
                GetSQL_Insert_FML_BatchPickJob &= ", [BatchCardID] "
                GetSQL_Insert_FML_BatchPickJob &= ", [Notes] "
                GetSQL_Insert_FML_BatchPickJob &= ", [PickDate] "
                GetSQL_Insert_FML_BatchPickJob &= ", [EnteredByID] "
                GetSQL_Insert_FML_BatchPickJob &= ", [EnteredDate] "
                GetSQL_Insert_FML_BatchPickJob &= ", [LastUpdated] "
                GetSQL_Insert_FML_BatchPickJob &= ", [LastUserID] "
                GetSQL_Insert_FML_BatchPickJob &= ", [WarehouseID] "
                GetSQL_Insert_FML_BatchPickJob &= ", [StatusID] "
                GetSQL_Insert_FML_BatchPickJob &= ", [PickQty] "
                GetSQL_Insert_FML_BatchPickJob &= ", [OutstandingFlag] "
                GetSQL_Insert_FML_BatchPickJob &= ", [IssueNo] "
                GetSQL_Insert_FML_BatchPickJob &= ", [IsReversalFlag] "
                GetSQL_Insert_FML_BatchPickJob &= " ) "
                GetSQL_Insert_FML_BatchPickJob &= " VALUES "
                GetSQL_Insert_FML_BatchPickJob &= " ( "
                ' ID is left out of the column list so the database assigns it, and
                ' InsertFML_BatchPickJob reads it back through Identity.
                GetSQL_Insert_FML_BatchPickJob &= "  @PickNumber"
                GetSQL_Insert_FML_BatchPickJob &= ", " & CStr(.BatchCardID)
                GetSQL_Insert_FML_BatchPickJob &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_FML_BatchPickJob &= ", " & typConnection.dbcConnector.Date2SQL(.PickDate)
                GetSQL_Insert_FML_BatchPickJob &= ", " & CStr(.EnteredByID)
                ' EnteredDate and LastUpdated are both stamped with the server clock, so the
                ' object's own values for these two fields are ignored on insert.
                GetSQL_Insert_FML_BatchPickJob &= ", getdate()"
                GetSQL_Insert_FML_BatchPickJob &= ", getdate() "
                GetSQL_Insert_FML_BatchPickJob &= ", " & CStr(.LastUserID)
                GetSQL_Insert_FML_BatchPickJob &= ", " & CStr(.WarehouseID)
                GetSQL_Insert_FML_BatchPickJob &= ", " & CStr(.StatusID)
                GetSQL_Insert_FML_BatchPickJob &= ", " & CStr(.PickQty)
                GetSQL_Insert_FML_BatchPickJob &= ", " & CStr(.OutstandingFlag)
                GetSQL_Insert_FML_BatchPickJob &= ", @IssueNo "
                GetSQL_Insert_FML_BatchPickJob &= ", " & CStr(.IsReversalFlag)
                GetSQL_Insert_FML_BatchPickJob &= " ) "
            End With
        Catch ex As Exception
            ' The returned text calls the LogCriticalError procedure with this method's name, so
            ' callers that execute the string run that call in place of the insert.
            GetSQL_Insert_FML_BatchPickJob = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Builds an UPDATE that rewrites every header column of the row with the given ID. IssueNo is
    ''' not part of the SET list, so an update never changes the number assigned at insert.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_BatchPickJob(ByVal typFML_BatchPickJob As cls_FML_BatchPickJob,
                                                          ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_FML_BatchPickJob = ""
        Try

            With typFML_BatchPickJob
                GetSQL_Update_FML_BatchPickJob = " UPDATE [FML_BatchPickJob] "
                GetSQL_Update_FML_BatchPickJob &= " SET "
                GetSQL_Update_FML_BatchPickJob &= "  [PickNumber] = " & typConnection.dbcConnector.Str2SQL(.PickNumber)
                GetSQL_Update_FML_BatchPickJob &= ", [BatchCardID] = " & CStr(.BatchCardID)
                GetSQL_Update_FML_BatchPickJob &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_FML_BatchPickJob &= ", [PickDate] = " & typConnection.dbcConnector.Date2SQL(.PickDate)
                GetSQL_Update_FML_BatchPickJob &= ", [EnteredByID] = " & CStr(.EnteredByID)
                ' EnteredDate is written back from the object, so the object must still hold the
                ' date it was loaded with; LastUpdated always takes the server clock.
                GetSQL_Update_FML_BatchPickJob &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                GetSQL_Update_FML_BatchPickJob &= ", [LastUpdated] = getdate() "
                GetSQL_Update_FML_BatchPickJob &= ", [LastUserID] = " & CStr(.LastUserID)
                GetSQL_Update_FML_BatchPickJob &= ", [WarehouseID] = " & CStr(.WarehouseID)
                GetSQL_Update_FML_BatchPickJob &= ", [StatusID] = " & CStr(.StatusID)
                GetSQL_Update_FML_BatchPickJob &= ", [PickQty] = " & CStr(.PickQty)
                GetSQL_Update_FML_BatchPickJob &= ", [OutstandingFlag] = " & CStr(.OutstandingFlag)
                ' A failure while building returns the LogCriticalError call instead of the
                ' UPDATE, and UpdateFML_BatchPickJob executes whatever string comes back.
                GetSQL_Update_FML_BatchPickJob &= ", [IsReversalFlag] = " & CStr(.IsReversalFlag)
                GetSQL_Update_FML_BatchPickJob &= " WHERE "
                GetSQL_Update_FML_BatchPickJob &= " [ID] "
                GetSQL_Update_FML_BatchPickJob &= " = "
                GetSQL_Update_FML_BatchPickJob &= CStr(.ID)

            End With

        Catch ex As Exception
            GetSQL_Update_FML_BatchPickJob = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a DELETE for the header row only, keyed on the object's ID; rows in other tables for
    ''' this job are not included.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_BatchPickJob(ByVal typFML_BatchPickJob As cls_FML_BatchPickJob,
                                                          ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_FML_BatchPickJob = ""
        Try
            GetSQL_Delete_FML_BatchPickJob = " DELETE [FML_BatchPickJob] "
            GetSQL_Delete_FML_BatchPickJob &= " WHERE "
            GetSQL_Delete_FML_BatchPickJob &= " [ID] = " & typFML_BatchPickJob.ID

        Catch ex As Exception
            GetSQL_Delete_FML_BatchPickJob = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the SELECT whose column list Populate_FML_BatchPickJob reads by name; keep the two
    ''' lists in step when adding columns.
    ''' </summary>
    Public Shared Function GetSQL_FML_BatchPickJob(ByVal typConnection As clsConnectionVars,
                                                   Optional ByVal sCondition As String = "") As String
        GetSQL_FML_BatchPickJob = ""
        Try
            GetSQL_FML_BatchPickJob = " SELECT "
            GetSQL_FML_BatchPickJob &= "  [ID] "
            GetSQL_FML_BatchPickJob &= ", [PickNumber] "
            GetSQL_FML_BatchPickJob &= ", [BatchCardID] "
            GetSQL_FML_BatchPickJob &= ", [Notes] "
            GetSQL_FML_BatchPickJob &= ", [PickDate] "
            GetSQL_FML_BatchPickJob &= ", [EnteredByID] "
            GetSQL_FML_BatchPickJob &= ", [EnteredDate] "
            GetSQL_FML_BatchPickJob &= ", [LastUpdated] "
            GetSQL_FML_BatchPickJob &= ", [LastUserID] "
            GetSQL_FML_BatchPickJob &= ", [WarehouseID] "
            GetSQL_FML_BatchPickJob &= ", [StatusID] "
            GetSQL_FML_BatchPickJob &= ", [PickQty] "
            GetSQL_FML_BatchPickJob &= ", [OutstandingFlag] "
            GetSQL_FML_BatchPickJob &= ", [IssueNo] "
            GetSQL_FML_BatchPickJob &= ", [IsReversalFlag] "
            GetSQL_FML_BatchPickJob &= " FROM [FML_BatchPickJob] "
            ' sCondition is appended as raw SQL, so it must carry its own WHERE or ORDER BY
            ' keyword and a leading space, as the ID overload's " WHERE [ID] = ..." does.
            GetSQL_FML_BatchPickJob &= sCondition

        Catch ex As Exception
            GetSQL_FML_BatchPickJob = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' The argument is matched against the pick job's own [ID] column. Overload resolution picks
    ''' this version for a Long and the search-clause version for a String.
    ''' </summary>
    Public Shared Function GetFML_BatchPickJob(ByVal lFML_BatchPickBatchCardID As Long,
                                               ByVal typConnection As clsConnectionVars) As cls_FML_BatchPickJob

        GetFML_BatchPickJob = New cls_FML_BatchPickJob
        Try
            ' Delegates to the String overload, so a missing job comes back as the unfilled object
            ' rather than Nothing.
            GetFML_BatchPickJob = GetFML_BatchPickJob(" WHERE [ID] = " & CStr(lFML_BatchPickBatchCardID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only the first returned row; if the clause
    ''' matches several jobs the rest are ignored.
    ''' </summary>
    Public Shared Function GetFML_BatchPickJob(ByVal sSearchClause As String,
                                               ByVal typConnection As clsConnectionVars) As cls_FML_BatchPickJob
        GetFML_BatchPickJob = New cls_FML_BatchPickJob
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FML_BatchPickJob(typConnection, sSearchClause)

            ' The dataset goes straight into Populate_FML_BatchPickJob, which handles empty and
            ' error results itself.
            GetFML_BatchPickJob = Populate_FML_BatchPickJob(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Reduce/incrementing Pick Bin and the WIP Bin for the warehouse associated with the commit.
    ''' </summary>
    ''' <param name="typBatchPickJob"></param>
    ''' <param name="bAllowNegative"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function IssueStock(ByVal typBatchPickJob As cls_FML_BatchPickJob,
                                      ByVal bAllowNegative As Boolean,
                                      ByVal typConnection As clsConnectionVars) As Boolean

        ' Needs an open transaction on the connector, since the stock transactions are written
        ' with ExecTransaction. The function name is never set before the Try, so an exception
        ' leaves the result False.
        Try
            Dim Sql As String = ""
            Dim typWarehouse As cls_WMS_Warehouse
            Dim lstStockTransactions As New List(Of cls_WMS_StockTransaction)

            ' The warehouse is loaded only for its WIP bin, which becomes the other side of every
            ' stock transaction built from the pick lines.
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, typBatchPickJob.WarehouseID, True, False)
            lstStockTransactions = clsBatchPickJobLine.PopulateStockTransactions(typBatchPickJob, typWarehouse.WIPBinLocationID, typConnection)

            ' Bin stock levels are adjusted before the transaction records are saved; when
            ' bAllowNegative is False, it is UpdateStockLevels that decides whether a bin may go
            ' below zero.
            IssueStock = clsProductWarehouseBatchBin.UpdateStockLevels(lstStockTransactions,
                                                                       typConnection,
                                                                       bAllowNegative,
                                                                       False)

            ' The transaction records are written only after the stock levels were updated
            ' successfully.
            If IssueStock Then
                Sql = clsStockTransaction.SaveStocktransactions(lstStockTransactions, typConnection)
                IssueStock = typConnection.dbcConnector.ExecTransaction(Sql)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Records the effect of a save, issue or reversal on the batch card. bIsIssue and bIsReverse
    ''' are never both True in the calls here: a plain save only sets the active job, an issue
    ''' clears the active job and adds the picked quantity, and a reversal makes this job active
    ''' again and subtracts it. Issues and reversals then write one parts-used row per bin line,
    ''' plus one per non-inventory line, each stamped with the job's IssueNo. Must run inside the
    ''' caller's transaction.
    ''' </summary>
    Private Shared Function UpdateBatchCard(ByVal typBatchPickJob As cls_FML_BatchPickJob,
                                                  ByVal bIsIssue As Boolean,
                                                  ByVal bIsReverse As Boolean,
                                                  ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim bResult As Boolean
            Dim iLoop As Integer
            Dim iLoop1 As Integer
            Dim typPartUsed As cls_FML_BatchCardPartsUsed

            'R37 R065871
            'When deactivating a Pick Job decrement the overall batch's picked quantity
            'and also the picked quantity of that Batch's products.
            'Use the sign of the bIsReverse parameter as a factor when calculating the value.
            Dim intBatchCardActiveJob As Long = -1

            ' A job flagged as a reversal skips every batch card and finished-product update and
            ' goes straight to the parts-used rows.
            If typBatchPickJob.IsReversalFlag <> YesNoType.Yes Then
                'set the activejobid field to this pick job id if it's NOT being via an issue
                'where we set the field accordingly
                If Not bIsIssue Then
                    ' A non-issue call marks this job as the batch card's active pick job;
                    ' ValidateReversePick later refuses a reversal while any active job is set.
                    sSQL = "UPDATE FML_BatchCard SET ActivePickJobID = " & typBatchPickJob.ID

                    ' A reversal subtracts the job's PickQty from the card's picked total (PickQty
                    ' × -1 is appended), and it leaves StatusID alone.
                    If bIsReverse Then
                        'id this a reversal we should subtract the quantity on the pick job
                        'from the previously picked quantity
                        sSQL &= ", PickedQty = PickedQty + " & CStr(typBatchPickJob.PickQty * -1)
                    Else
                        'if it's not a reversal we should increment the batch card's status to 'In Progress'
                        sSQL &= ", StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.InProgress, typConnection)
                    End If

                    sSQL &= " WHERE ID = " & typBatchPickJob.BatchCardID

                Else
                    'If bIsIssue then set the activejobid value to zero and 
                    'increment the pickedqty amount giving a value between 0 and the batch card quantity
                    sSQL = "UPDATE FML_BatchCard SET ActivePickJobID = 0, "

                    'R37 R065871
                    'Do not allow the PickedQty to exceed the Quantity value on Batch Card
                    sSQL &= " PickedQty = "
                    ' The issue adds PickQty but caps the result at the card's Quantity. Example:
                    ' PickedQty 80, PickQty 30, Quantity 100 gives 110, which is over 100, so
                    ' PickedQty becomes 100.
                    sSQL &= " CASE WHEN (PickedQty + " & CStr(typBatchPickJob.PickQty) & ") > Quantity "
                    sSQL &= " THEN Quantity "
                    sSQL &= " ELSE (PickedQty + " & CStr(typBatchPickJob.PickQty) & ") "
                    sSQL &= " END "
                    sSQL &= ", StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.InProgress, typConnection)
                    sSQL &= " WHERE ID = " & typBatchPickJob.BatchCardID
                End If

                ' The batch card update runs before the product rows; if it fails, neither product
                ' rows nor parts-used rows are written.
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

                'update the picked quantity against the associated finished product linked to this batch card.
                If bResult _
                    AndAlso typBatchPickJob.FinishedProducts.Count > 0 _
                    And (bIsIssue Or bIsReverse) Then
                    ' Product rows are touched only for issues and reversals and only when the job
                    ' lists finished products; each row is found by ProductID and BatchCardID, and
                    ' the first failure stops the loop.
                    For iLoop = 0 To typBatchPickJob.FinishedProducts.Count - 1
                        sSQL = "UPDATE FML_BatchCardProduct SET PickedQty = "
                        ' On reversal the product's PickedQty drops by the line's PickQty with no
                        ' floor; on issue it rises but is capped at EstimatedQty, the same way the
                        ' card is capped at Quantity.
                        If bIsReverse Then
                            sSQL &= " PickedQty + " & CStr(typBatchPickJob.FinishedProducts(iLoop).PickQty * -1)
                        Else
                            'R37 R065871
                            'Only increase the PickedQty to it's respective FinishedProduct EstimatedQty value
                            sSQL &= " CASE WHEN PickedQty + " & CStr(typBatchPickJob.FinishedProducts(iLoop).PickQty) & " > EstimatedQty "
                            sSQL &= " THEN EstimatedQty "
                            sSQL &= " ELSE (PickedQty + " & CStr(typBatchPickJob.FinishedProducts(iLoop).PickQty) & ") "
                            sSQL &= " END "
                        End If

                        sSQL &= " WHERE ProductID = " & typBatchPickJob.FinishedProducts(iLoop).ProductID
                        sSQL &= " AND BatchCardID = " & typBatchPickJob.BatchCardID
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not bResult Then
                            Exit For
                        End If
                    Next
                End If

            Else
                ' Reversal-flagged jobs count as successful here so the parts-used section below
                ' still runs.
                bResult = True
            End If

            ' A plain save ends here; only issues and reversals write parts-used rows.
            If bResult And (bIsIssue Or bIsReverse) Then
                'create a batchcardpart used record for each detail record on the pick job lines
                For iLoop = 0 To typBatchPickJob.PickJobLines.Count - 1

                    ' Lines with a zero Quantity, for example those left with nothing after
                    ' PopulateBins moved their whole amount to pending, produce no parts-used
                    ' rows.
                    If typBatchPickJob.PickJobLines(iLoop).Quantity <> 0 Then
                        For iLoop1 = 0 To typBatchPickJob.PickJobLines(iLoop).BatchBinLines.Count - 1
                            With typBatchPickJob.PickJobLines(iLoop)
                                ' The bin line gets the parent line's product and mix copied onto
                                ' it, because PopulateBatchStockUsed builds the parts-used row
                                ' from the bin line alone.
                                .BatchBinLines(iLoop1)._ProductID = .ProductID
                                .BatchBinLines(iLoop1)._MixName = .MixName
                            End With
                            ' One parts-used row per bin line, carrying that bin's serial batch,
                            ' grade and dates.
                            typPartUsed = PopulateBatchStockUsed(typBatchPickJob.BatchCardID, typBatchPickJob.PickJobLines(iLoop).BatchBinLines(iLoop1), typConnection)
                            'With the results of the sort set the issue no on each used item so they can be traced back
                            'to the corresponding pickjob/pickjobline record.
                            typPartUsed.IssueNo = typBatchPickJob.IssueNo

                            ' A reversal writes the same rows with a negative PickedQty, so the
                            ' sums per issue net back to zero.
                            If bIsReverse Then
                                typPartUsed.PickedQty *= -1
                            End If
                            ' Each row is saved, then its database ID is read back onto the
                            ' object, then the load sequence is adjusted for it; the load-sequence
                            ' step relies on the ID being filled first.
                            sSQL = clsBatchCardPartsUsed.GetSQL_SaveBatchCardPartsUsed(typPartUsed, typConnection)
                            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                            If bResult Then
                                bResult = clsBatchCardPartsUsed.PopulateBatchCardPartID(typPartUsed, typConnection)
                            End If
                            If bResult Then
                                bResult = clsBatchCardLoadSeq.SavePickedQtyAlterIntoSequence(typPartUsed, typConnection)
                            End If
                            If Not bResult Then
                                Exit For
                            End If
                        Next
                        If Not bResult Then
                            Exit For
                        End If

                        ''R43 R071124
                        If typBatchPickJob.PickJobLines(iLoop)._ProductNonInv = YesNoType.Yes Then
                            With typBatchPickJob.PickJobLines(iLoop)
                                ' Non-inventory lines have no bin lines of their own, so one extra
                                ' parts-used row is built directly from the line, using its
                                ' SOHQuantity as the picked amount.
                                typPartUsed = New cls_FML_BatchCardPartsUsed
                                typPartUsed.BatchCardID = typBatchPickJob.BatchCardID
                                typPartUsed.IssueNo = typBatchPickJob.IssueNo
                                typPartUsed.ProductID = .ProductID
                                typPartUsed.PickedQty = .SOHQuantity
                                If bIsReverse Then
                                    typPartUsed.PickedQty *= -1
                                End If
                                ' The UOM is the product's SOH unit, looked up through
                                ' GetProdAltUOM with the -1 value held in intBatchCardActiveJob,
                                ' the same way PopulateBatchStockUsed does it.
                                typPartUsed.UOMID = clsProdAltUOM.GetProdAltUOM(typConnection, intBatchCardActiveJob, .ProductID, clsProduct.GetProductSOH_UOMID(.ProductID, typConnection)).ID

                                sSQL = clsBatchCardPartsUsed.GetSQL_SaveBatchCardPartsUsed(typPartUsed, typConnection)
                                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                                If bResult Then
                                    bResult = clsBatchCardPartsUsed.PopulateBatchCardPartID(typPartUsed, typConnection)
                                End If
                                If bResult Then
                                    bResult = clsBatchCardLoadSeq.SavePickedQtyAlterIntoSequence(typPartUsed, typConnection)
                                End If
                                If Not bResult Then
                                    Exit For
                                End If
                            End With
                        End If

                        If Not bResult Then
                            Exit For
                        End If
                    End If
                Next
                ' Only runs when the caller attached the batch card object, as ReversePick does;
                ' its return value is not checked, so it cannot fail the save.
                If bResult And Not typBatchPickJob._BatchCard Is Nothing Then
                    ''R41 R069226
                    'If no product id is specified for the consume line issue on the pick job to
                    'to the load sequence where possible.
                    Call clsBatchLoadSequenceFunction.LoadSequenceFromPickJobs(typBatchPickJob._BatchCard, Nothing, typConnection)
                End If
                If bResult Then
                    'Remove any rows with blank values and quantities of zero (part used and waste out).
                    sSQL = clsBatchCardPartsUsed.GetSQL_DeleteBlankLines(typBatchPickJob.BatchCardID, typConnection)
                    ' The final clean-up deletes parts-used rows that GetSQL_DeleteBlankLines
                    ' selects for this card, after all rows for this issue have been written.
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If

            ' bResult carries the outcome of the last step that ran; an exception also yields
            ' False.
            UpdateBatchCard = bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            UpdateBatchCard = False
        End Try

    End Function

    ''' <summary>
    ''' Create a batch card active pick job.
    ''' </summary>
    ''' <param name="lBatchCardID"></param>
    ''' <param name="lPickJobID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks>After each insert the batch card record should be updated with the Activepickjob id value.</remarks>
    Private Shared Function CreateBatchCardPickJob(ByVal lBatchCardID As Long,
                                                  ByRef lPickJobID As Long,
                                                  ByVal typConnection As clsConnectionVars) As Boolean

        ' Generates an unissued pick job for one batch card from its outstanding parts list and
        ' inserts it within the caller's open transaction. When nothing is outstanding it returns
        ' True without creating a job and leaves lPickJobID unchanged, so BulkPrintBatchPickJobs
        ' resets it to 0 beforehand. A bin lookup failure jumps to ErrorHandler and returns False.
        Try
            'the pick job will be populated with lines based on a dataview of outstanding components
            'issued. These components are found in the FML_BatchLoadSequence
            'table.
            Dim dtvOutstandingItems As DataView
            Dim typPickJobLine As cls_FML_BatchPickJobLine
            Dim typFML_BatchPickJob As New cls_FML_BatchPickJob
            Dim intLoop As Integer
            Dim bAutoIssue As Boolean
            Dim typBatchCard As cls_FML_BatchCard
            Dim typWastageLines As DataView
            Dim typProdAltUOM As cls_ProdAltUOM
            Dim lGradeID As Long = -1

            With New clsDefaultValueVar(typConnection, "BATCH_CARD")
                ' Auto-issue is on only when the BATCH_CARD default AUTO_ISSUE_CONSUME equals the
                ' Yes value from clsYesNoVar; the flag is passed on to GetPickJobPartsList.
                If .GetValue("AUTO_ISSUE_CONSUME", clsDefaultValueVar.EnumReturnValue.DefaultValue) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                    bAutoIssue = True
                End If
            End With
            ' The batch card supplies the formula for wastage lines, the warehouse and scheduled
            ' date for bin lookups, and the quantities for the header's PickQty.
            typBatchCard = clsBatchCard.GetFML_BatchCard(lBatchCardID, typConnection, True, False)

            typWastageLines = clsFML_Wastage.GetFML_WastageLinesForFormula(typBatchCard.FormulaID, typConnection)
            'If the do not take wastage into account when creating the pick items (060551)
            'Set the line quantities to their SOH amounts
            dtvOutstandingItems = clsBatchCard.GetPickJobPartsList(typBatchCard, True, 99, typWastageLines, bAutoIssue, typConnection, Nothing)

            ' The filter only tests whether any row has a positive quantity.
            dtvOutstandingItems.RowFilter = "Quantity > 0 "
            If dtvOutstandingItems.Count = 0 Then
                ' Nothing outstanding counts as success, so bulk printing moves on to the next
                ' card without a job for this one.
                Return True
            Else
                'clear the filter so all records are present
                dtvOutstandingItems.RowFilter = ""
            End If

            'create a line for each item
            For intLoop = 0 To dtvOutstandingItems.Count - 1
                With dtvOutstandingItems(intLoop)

                    ' The row's UOM is turned into the product's alternative UOM record, whose
                    ' ConversionQty converts line quantities to stock-on-hand units.
                    typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lGradeID, CLng(.Item("ProductID")), .Item("UOMID"))

                    typPickJobLine = New cls_FML_BatchPickJobLine
                    ' Line numbers follow the view order starting at 1, including rows with zero
                    ' quantity.
                    typPickJobLine.LineNumber = CStr(intLoop + 1)
                    typPickJobLine.ProductID = CLng(.Item("ProductID"))
                    typPickJobLine.ProductUOMID = typProdAltUOM.ID
                    typPickJobLine.MixName = .Item("MixName").ToString
                    typPickJobLine.Quantity = CDbl(.Item("Quantity"))
                    ' SOHQuantity = Quantity × ConversionQty, rounded to 6 places. Example: 2.5
                    ' boxes at 12 per box gives an SOH quantity of 30.
                    typPickJobLine.SOHQuantity = gcmlFunction.RoundNumber(.Item("Quantity") * typProdAltUOM.ConversionQty, 6)
                    typPickJobLine.IsPackaging = CInt(.Item("IsPackaging"))
                    typPickJobLine.IsPrePack = CInt(.Item("IsPrePack"))

                    'V7.27.2 R02 T006051
                    typPickJobLine.NeededQty = CDbl(.Item("Quantity"))
                    ' The needed quantities start equal to the line quantities with nothing
                    ' pending; PopulateBins may then move part of Quantity into PendingQty.
                    typPickJobLine.NeededSOHQty = typPickJobLine.SOHQuantity
                    typPickJobLine.PendingQty = 0
                    typPickJobLine._UOMConvQty = typProdAltUOM.ConversionQty
                    typPickJobLine._TraceabilityID = CLng(.Item("TraceabilityID"))
                    typPickJobLine._ProductNonInv = CInt(.Item("NonInventory"))
                End With
                ' Only lines with a positive quantity are assigned to bins; zero lines are still
                ' added to the job without bin lines.
                If typPickJobLine.Quantity > 0 Then
                    'Populate the bins list from which stock will be issued in the warehouse assigned to the batch card. R36 R065595
                    If Not PopulateBins(typFML_BatchPickJob, typBatchCard, typPickJobLine, typConnection) Then
                        ' The jump skips the insert and falls out of the Try to the final Return
                        ' False.
                        GoTo ErrorHandler
                    End If
                End If
                'Add the pick job line to the collection of pick job lines.
                typFML_BatchPickJob.PickJobLines.Add(typPickJobLine)
            Next

            ' Header fields are set after the lines so the lines can be built first; PickQty is
            ' what is still unpicked on the card, for example Quantity 100 with 40 picked gives
            ' 60.
            typFML_BatchPickJob.BatchCardID = typBatchCard.ID
            typFML_BatchPickJob.StatusID = clsParamVar.GetID(typConnection, "BATCH_PICK_JOB_STATUS", eBatchPickJobStatus.PickGenerated)
            typFML_BatchPickJob.PickDate = Today
            typFML_BatchPickJob.EnteredByID = typConnection.chlHandler.UserID
            typFML_BatchPickJob.EnteredDate = Now()
            typFML_BatchPickJob.LastUpdated = Now()
            typFML_BatchPickJob.LastUserID = typConnection.chlHandler.UserID
            typFML_BatchPickJob.WarehouseID = typBatchCard.WarehouseID
            typFML_BatchPickJob.PickQty = typBatchCard.Quantity - typBatchCard.PickedQty
            typFML_BatchPickJob.OutstandingFlag = YesNoType.Yes
            ' Setting _dtvOutstanding makes InsertFML_BatchPickJob skip its rollback and reapply
            ' of commitments for this job, unless it is flagged as a reversal.
            typFML_BatchPickJob._dtvOutstanding = dtvOutstandingItems
            typFML_BatchPickJob._BatchNumber = typBatchCard.BatchNumber

            ' Inserted as a non-issue job with negatives allowed, nested in the caller's
            ' transaction; only on success does lPickJobID receive the new ID.
            If clsBatchPickJob.InsertFML_BatchPickJob(typFML_BatchPickJob, False, True, typConnection, True) Then
                'Link the pick job to the batch card

                lPickJobID = typFML_BatchPickJob.ID
                Return True
            Else
                Return False
            End If

' Reached only through the GoTo above; execution falls out of the Try block to Return False.
ErrorHandler:

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Assigns stock from pick bins to one pick line until the line's SOH quantity is covered or
    ''' the bins run out, appending a bin line per bin used. Quantities are tracked in SOH units and
    ''' converted back to the line's unit with _UOMConvQty for each bin line. Any shortfall becomes
    ''' PendingQty and is taken off the line's Quantity. The result is False on a lookup error or an
    ''' exception, for example a zero conversion factor once a bin has stock.
    ''' </summary>
    Public Shared Function PopulateBins(ByVal typPickJob As cls_FML_BatchPickJob,
                                        ByVal typBatchCard As cls_FML_BatchCard,
                                        ByVal typLine As cls_FML_BatchPickJobLine,
                                        ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim strSQL As String = ""
            ' decRemainingQty counts down in SOH units from the line's SOH quantity.
            Dim decRemainingQty As Decimal = CDec(typLine.SOHQuantity)
            Dim tbl As DataTable
            Dim dts As DataSet
            Dim typBinLine As cls_FML_BatchPickJobBatchBin
            Dim decAvailableQty As Decimal
            Dim decUsed As Decimal
            Dim decConvQty As Decimal = typLine._UOMConvQty

            ' The lookup uses the batch card's warehouse and its scheduled date, not the pick date
            ' on the job.
            strSQL = GetPickBinsSQL(typBatchCard.WarehouseID,
                                    typLine.ProductID,
                                    CDec(typLine.SOHQuantity),
                                    typBatchCard.ScheduledDate,
                                    typConnection)

            dts = typConnection.dbcConnector.GetDataSet(strSQL)

            ' An empty result adds no bin lines, so the whole quantity ends up pending below.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    PopulateBins = False
                    Exit Function
                Case TrueFalseErrorType.False
                    With dts
                        tbl = .Tables(0)
                    End With

                    ' Bins are consumed in the order set by GetPickBinsSQL, highest PickRating
                    ' first.
                    For intLoop As Integer = 0 To tbl.Rows.Count - 1
                        'Generate a bin line for each bin location returned from the function GetPickBins
                        'until either the quantity on the pick job line has been met or the 
                        'quantity available runs out.
                        'Then return that quantity from the quantity remaining.
                        With tbl.Rows(intLoop)
                            ' A bin's available stock is its SOH less what is reserved less what
                            ' earlier lines of this same job already took from it, so two lines
                            ' for the same product cannot both claim one bin's stock.
                            decAvailableQty = gcmlFunction.GetValue(.Item("SOHQty").ToString, 6)
                            decAvailableQty -= gcmlFunction.GetValue(.Item("ReservedQty").ToString, 6)
                            decAvailableQty -= GetTotalUsed(typPickJob, CLng(.Item("ID")), typConnection)
                            ' Bins with nothing left to offer are skipped and get no bin line.
                            If decAvailableQty > 0 Then

                                typBinLine = New cls_FML_BatchPickJobBatchBin
                                ' Each bin gives the lesser of what is still needed and what it
                                ' holds. Example at 12 per box: 30 needed, bin A holds 18, so its
                                ' line gets 18 / 12 = 1.5 and 12 remain; bin B holds 20, so its
                                ' line gets 12 / 12 = 1 and the loop stops.
                                If decRemainingQty > decAvailableQty Then
                                    typBinLine.Quantity = CDbl(gcmlFunction.RoundNumber(CDec(decAvailableQty / decConvQty), 6))
                                    decRemainingQty -= decAvailableQty
                                Else
                                    typBinLine.Quantity = CDbl(gcmlFunction.RoundNumber(CDec(decRemainingQty / decConvQty), 6))
                                    decRemainingQty = 0
                                End If

                                ' The bin line keeps the stock identity (serial batch, grade,
                                ' dates, bin location and the ProdWHBatchBin ID) so stock
                                ' transactions and parts-used rows can target that exact stock.
                                typBinLine.SerialBatch = .Item("Serial_Batch").ToString
                                typBinLine.GradeID = CLng(.Item("GradeID"))
                                If Not IsDBNull(.Item("UseByDate")) Then
                                    typBinLine.UseByDate = CDate(.Item("UseByDate"))
                                End If
                                If Not IsDBNull(.Item("MfgDate")) Then
                                    typBinLine.MfgDate = CDate(.Item("MfgDate"))
                                End If
                                typBinLine.BinLocationID = CLng(.Item("BinLocationID"))
                                typBinLine.ProdWHBatchBinID = CLng(.Item("ID"))
                                typBinLine._MixName = typLine.MixName
                                typBinLine._ProductID = typLine.ProductID

                                typLine.BatchBinLines.Add(typBinLine)
                            End If

                        End With

                        ' Stop as soon as the line is fully covered so no further bins are
                        ' touched.
                        If decRemainingQty = 0 Then
                            Exit For
                        End If

                    Next
            End Select

            'R47 R073052
            'Allow recording of a pending job
            If decRemainingQty > 0 Then
                'Deduct the pending quantity from the line's main quantity 
                typLine.PendingQty = CDbl(gcmlFunction.RoundNumber(CDec(decRemainingQty / decConvQty), 6))
                ' Example: 30 SOH needed but only 18 available leaves 12, so PendingQty = 12 / 12
                ' = 1 and Quantity drops from 2.5 to 1.5; CreatePendingJob later turns that
                ' pending amount into a new job.
                typLine.Quantity -= typLine.PendingQty
            End If

            ' Reached on success, including the empty-result case with everything pending.
            PopulateBins = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Sums the SOHQuantity of every bin line on the job that draws from the given ProdWHBatchBin
    ''' record; returns 0 when none do. Only lines already added to PickJobLines are counted.
    ''' </summary>
    Private Shared Function GetTotalUsed(ByVal typPickJob As cls_FML_BatchPickJob,
                                         ByVal lProdWHBatchBinID As Long,
                                         ByVal typConnection As clsConnectionVars) As Decimal
        Try
            Dim typPickLine As cls_FML_BatchPickJobLine

            For intLoop As Integer = 0 To typPickJob.PickJobLines.Count - 1

                typPickLine = typPickJob.PickJobLines.Item(intLoop)

                For intLoop1 As Integer = 0 To typPickLine.BatchBinLines.Count - 1

                    ' A bin may be used by several lines, so all matches are added rather than
                    ' stopping at the first.
                    If typPickLine.BatchBinLines(intLoop1).ProdWHBatchBinID = lProdWHBatchBinID Then
                        GetTotalUsed += typPickLine.BatchBinLines(intLoop1).SOHQuantity
                    End If

                Next

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Turns one pick bin line into an unsaved parts-used row for the batch card; the caller sets
    ''' IssueNo, flips the sign on reversal and saves it. On an exception the row is returned partly
    ''' filled.
    ''' </summary>
    Private Shared Function PopulateBatchStockUsed(ByVal lBatchCardID As Long,
                                                  ByVal typBatchPickJobBin As cls_FML_BatchPickJobBatchBin,
                                                  ByVal typConnection As clsConnectionVars) As cls_FML_BatchCardPartsUsed

        PopulateBatchStockUsed = New cls_FML_BatchCardPartsUsed
        Try
            'Search for records in the table FML_BatchCardPartsUsed.
            '2 Find the stock levels for the warehouse requested

            Dim lActiveJobID As Long = -1
            With PopulateBatchStockUsed
                .BatchCardID = lBatchCardID
                .ProductID = typBatchPickJobBin._ProductID
                .SerialBatch = typBatchPickJobBin.SerialBatch
                .GradeID = typBatchPickJobBin.GradeID
                .UseByDate = typBatchPickJobBin.UseByDate
                .MfgDate = typBatchPickJobBin.MfgDate
                ' The picked amount is the bin line's SOH quantity, so parts-used rows are in
                ' stock units.
                .PickedQty = CDec(typBatchPickJobBin.SOHQuantity)
                ' The UOM is the product's SOH unit resolved through GetProdAltUOM, matching the
                ' SOH-based PickedQty above.
                .UOMID = clsProdAltUOM.GetProdAltUOM(typConnection, lActiveJobID, .ProductID, clsProduct.GetProductSOH_UOMID(.ProductID, typConnection)).ID
                .MixName = typBatchPickJobBin._MixName
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Deletes a pick job that has not been issued, after checking that it exists, is still
    ''' PickGenerated and that its batch card is not locked. The rollback of its commitments, the
    ''' batch card reset and the delete go in one SQL batch run through CompleteTransaction.
    ''' User-facing refusals show a message and return False.
    ''' </summary>
    Public Shared Function CancelBatchPickJob(ByVal lPickBatchCardID As Long,
                                           ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            ' The lock type is resolved from the RECORD_LOCK_TYPE parameter whose numeric field
            ' holds the BatchPickJob lock type; the lock itself is checked on the batch card ID,
            ' not the pick job ID.
            Dim lRecordTypeID As Long = CLng(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE",
                                                          ManageParameters.SearchParam_Types.NumField1,
                                                          CStr(eRecordLockType.BatchPickJob),
                                                          ManageParameters.SearchParam_SortByTypes.ID))

            'Does the pick job exist?
            Dim typBatchPickJob As cls_FML_BatchPickJob = clsBatchPickJob.GetFML_BatchPickJob(lPickBatchCardID, typConnection)
            ' A zero ID means GetFML_BatchPickJob found nothing.
            If typBatchPickJob.ID = 0 Then
                'Record does not exist
                typConnection.chlHandler.MLMsg_Handler("clsBatchPickJob_1", MsgBoxStyle.Exclamation)
                Return False
            End If

            'Is the status entered?
            If typBatchPickJob.StatusID <> clsParamVar.GetID(typConnection, "BATCH_PICK_JOB_STATUS", eBatchPickJobStatus.PickGenerated) Then
                'Record status is not Entered
                typConnection.chlHandler.MLMsg_Handler("clsBatchPickJob_2", MsgBoxStyle.Exclamation)
                Return False
            End If

            Dim strLockUser As String = ""
            Dim strLockLocation As String = ""
            Dim strError As String = ""

            'Is this record available to be updated?
            If clsRecordLock.CheckLock(lRecordTypeID, typBatchPickJob.BatchCardID, False, typConnection, strLockUser, strLockLocation, 0) <> TrueFalseErrorType.False Then 'This record is not lockable- so don't lock it
                ' Any result other than False from CheckLock, including an error, counts as locked
                ' and stops the cancel.
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, strLockUser)
                Return False
            End If

            'All okay to now delete this record

            strSQL = ""
            ' The commitment rollback SQL comes first so it runs before the job row is deleted in
            ' the same batch.
            strSQL = clsBatchPickJobLine.GetSQL_RollbackCommitments(lPickBatchCardID, typConnection, False) & vbNewLine

            'When deactivating a Pick Job decrement the overall batch's picked quantity
            strSQL &= "UPDATE FML_BatchCard SET ActivePickJobID = 0 "
            'Restrict StatusID values updated to 'Entered' to values that equate zero within the batch
            strSQL &= ", StatusID = CASE WHEN PickedQty = 0 AND QtyCompleted = 0 AND StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.InProgress, typConnection)
            ' The card falls back to Entered only when it is still In Progress with nothing picked
            ' and nothing completed; otherwise its status stays as it is, while ActivePickJobID is
            ' always cleared.
            strSQL &= " THEN "
            strSQL &= clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)
            strSQL &= " ELSE StatusID END "
            strSQL &= " WHERE ID = " & typBatchPickJob.BatchCardID

            ' The header row is deleted last in the batch, after the card no longer points at it.
            strSQL &= " DELETE FROM FML_BatchPickJob WHERE ID = " & lPickBatchCardID

            ' CompleteTransaction receives the whole batch and its result is returned directly.
            Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return False

    End Function

    ''' <summary>
    ''' Undoes an issued pick job: after validation and loading its lines, it opens a transaction,
    ''' rolls back commitments, sets the job back to PickGenerated, posts negated stock
    ''' transactions, restores reservations, reverses the batch card totals and parts-used rows,
    ''' reapplies commitments and commits. Any failing step rolls everything back and reports the
    ''' connector's error.
    ''' </summary>
    Public Shared Function ReversePick(ByVal lPickBatchCardID As Long,
                                       ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim bResult As Boolean
            Dim strSQL As String = ""
            Dim typBatchPickJob As cls_FML_BatchPickJob
            Dim typWarehouse As cls_WMS_Warehouse
            Dim lstStockTransactions As New List(Of cls_WMS_StockTransaction)
            Dim intLoop As Integer

            ' The argument is a pick job ID; a missing job comes back with ID 0 and is refused by
            ' ValidateReversePick.
            typBatchPickJob = clsBatchPickJob.GetFML_BatchPickJob(lPickBatchCardID, typConnection)

            Dim typBatchCard As cls_FML_BatchCard = clsBatchCard.GetFML_BatchCard(typBatchPickJob.BatchCardID, typConnection, False, False)
            ' Attaching the batch card makes UpdateBatchCard rebuild the load sequence from pick
            ' jobs at the end.
            typBatchPickJob._BatchCard = typBatchCard

            If Not ValidateReversePick(typBatchPickJob, typConnection) Then
                Return False
            End If

            ' The lines are loaded before the transaction starts, because the stock transactions,
            ' reservations and parts-used reversal are all built from them.
            If Not clsBatchPickJobLine.PopulateBatchPickJobLines(typBatchPickJob, typConnection) Then
                Return False
            End If

            ' From here every step is gated on bResult, so the first failure skips the rest.
            bResult = typConnection.dbcConnector.BeginTransaction()

            ' Commitments are rolled back first and reapplied only after the batch card has been
            ' reversed, the same bracket InsertFML_BatchPickJob uses for reversals.
            If bResult Then bResult = clsBatchCard.RollbackCommitments(typBatchCard.ID, typBatchCard.WarehouseID, False, typConnection)

            If bResult Then
                'Update the status of this record
                strSQL = "UPDATE FML_BatchPickJob SET StatusID = " & clsParamVar.GetID(typConnection, "BATCH_PICK_JOB_STATUS", eBatchPickJobStatus.PickGenerated) & vbNewLine
                strSQL &= " WHERE ID = " & typBatchPickJob.ID & vbNewLine
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bResult Then
                'Create an opposite of the original package transactions and save those

                typWarehouse = clsWarehouse.GetWarehouse(typConnection, typBatchPickJob.WarehouseID, True, False)
                ' The stock transactions are rebuilt from the loaded lines exactly as IssueStock
                ' builds them, then negated.
                lstStockTransactions = clsBatchPickJobLine.PopulateStockTransactions(typBatchPickJob, typWarehouse.WIPBinLocationID, typConnection)

                'swop negative and positive values against these records-this will ensure that the original stock transactions are reversed 
                'and that the costs against these quantities are also reversed.
                For intLoop = 0 To lstStockTransactions.Count - 1
                    ' Both Qty and TransactionQty are negated so the new records offset the
                    ' originals in quantity and in cost.
                    lstStockTransactions(intLoop).Qty *= -1
                    lstStockTransactions(intLoop).TransactionQty *= -1
                Next

                ' Unlike IssueStock, the transaction records are saved before the bin stock levels
                ' are updated.
                strSQL = clsStockTransaction.SaveStocktransactions(lstStockTransactions, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                If bResult Then
                    'And also Update the records in the FML_ProductWarehouseBatchBin table

                    bResult = clsProductWarehouseBatchBin.UpdateStockLevels(lstStockTransactions, typConnection, False, False)
                End If
            End If
            ' Reservations are restored from the job's lines after the stock has been put back.
            If bResult Then
                'V7.27.2 R02 T006051
                bResult = clsBatchPickJobLine.UpdateReservations(typBatchPickJob.PickJobLines, typConnection)
            End If
            If bResult Then
                ' UpdateBatchCard is called with bIsReverse True, which makes this job the card's
                ' active pick job again, subtracts its PickQty and writes negative parts-used
                ' rows.
                bResult = UpdateBatchCard(typBatchPickJob, False, True, typConnection)
            End If
            If bResult Then
                ' Commitments are reapplied last, so they see the reversed picked quantities.
                bResult = clsBatchCard.ReApplyCommittments(typBatchCard.ID, False, typBatchCard.WarehouseID, typConnection)
            End If
            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            ' The connector's stored error is reported and cleared before returning False, so it
            ' does not leak into the next operation.
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
                Return False
            End If

            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Here the exception is reported before the rollback, and the connector error is
            ' cleared afterwards.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.dbcConnector.ClearErrorException()

        End Try

        Return False

    End Function

    Private Shared Function ValidateReversePick(ByVal typBatchPickJob As cls_FML_BatchPickJob,
                                                 ByVal typConnection As clsConnectionVars) As Boolean
        ' Runs the checks in a fixed order and stops at the first failure with its message: the
        ' job exists, is Issued, is not itself a reversal, its batch card is not locked, not in
        ' putaway, has no active pick job, the picked stock is unused, and the card is not in a
        ' stocktake.
        Try
            Dim strLockUser As String = ""
            Dim strLockLocation As String = ""
            Dim sSQL As String = ""

            'Does the Pick Job Header record exist?
            If typBatchPickJob.ID = 0 Then
                'Record does not exist
                typConnection.chlHandler.MLMsg_Handler("clsBatchPickJob_3", MsgBoxStyle.Exclamation)
                Return False
            End If

            'Does the Pick Job Header record status allow saving?
            If typBatchPickJob.StatusID <> clsParamVar.GetID(typConnection, "BATCH_PICK_JOB_STATUS", eBatchPickJobStatus.Issued) Then
                'Record status is not Confirmed
                typConnection.chlHandler.MLMsg_Handler("clsBatchPickJob_4", MsgBoxStyle.Exclamation)
                Return False
            End If

            'R39 R067147
            If typBatchPickJob.IsReversalFlag = YesNoType.Yes Then
                'Disallow re-reversal of reversed Pick Jobs
                typConnection.chlHandler.MLMsg_Handler("clsBatchPickJob_11", MsgBoxStyle.Exclamation)
                Return False
            End If

            'Is this record available to be updated?
            If clsRecordLock.CheckLock(CLng(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE",
                                                                     ManageParameters.SearchParam_Types.NumField1,
                                                                     CStr(eRecordLockType.BatchPickJob),
                                                                     ManageParameters.SearchParam_SortByTypes.ID)),
                         typBatchPickJob.BatchCardID, False, typConnection, strLockUser, strLockLocation, 0) <> TrueFalseErrorType.False Then

                'Yes? Then tell the user and exit the function
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, strLockUser)
                Return False
            End If

            'Check whether the batch has active activities against it before continuing.

            If clsBatchCard.IsBatchCardInPutaway(typBatchPickJob.BatchCardID, typConnection) Then
                ' A batch card still in putaway blocks the reversal.
                typConnection.chlHandler.MLMsg_Handler("clsBatchPickJob_7", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Any non-zero ActivePickJobID on the card, from this job or another, means a pick is
            ' in progress and blocks the reversal.
            sSQL = "SELECT ActivePickJobID FROM FML_BatchCard WHERE ID = " & typBatchPickJob.BatchCardID & " AND ActivePickJobID <> 0 "

            Dim dtsPickJobCount As DataSet

            dtsPickJobCount = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPickJobCount)
                Case TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("clsBatchPickJob_5", MsgBoxStyle.Exclamation)
                    Return False
                ' A query error is reported but does not stop validation; the checks after it
                ' still decide the result.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            ' Stock already used in an activity, or the check's own failure, blocks the reversal,
            ' since IsPickedStockUsed returns True in both cases.
            If IsPickedStockUsed(typBatchPickJob, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("clsBatchPickJob_6", MsgBoxStyle.Exclamation)
                Return False
            End If

            'R53 R077052
            If clsBatchCard.IsBatchCardInStocktake(typBatchPickJob.BatchCardID, typBatchPickJob.WarehouseID, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("clsBatchPickJob_12", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Only reached once every check has passed.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns true if any pick job lines exist for this picked quantity that has not yet been used in an activity 
    ''' </summary>
    ''' <param name="typBatchPickJob"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks>All field value comparisons are compared to zero because blank fields will cause a null result that will be classed as False. Any comparison of a field to a blank value will cause a False result to be shown and the evaluation will be treated as such.</remarks>
    Private Shared Function IsPickedStockUsed(ByVal typBatchPickJob As cls_FML_BatchPickJob,
                                              ByVal typConnection As clsConnectionVars) As Boolean
        ' Returns True when some line of the job cannot be reversed in full, based on the
        ' parts-used totals of this job's IssueNo on this batch card, and also on any error, so
        ' callers stop. A line counts as used when its product and mix have no parts-used rows for
        ' the issue, or when picked minus used is below the line's SOH quantity.
        Try
            Dim sSQL As String = ""
            Dim dtsResult As DataSet

            ' TOP 1 is enough because only the existence of one offending line matters.
            sSQL = "SELECT TOP 1 PartsUsed.PickedQty "
            sSQL &= " FROM FML_BatchPickJobLine"
            sSQL &= " LEFT JOIN ( SELECT SUM(PickedQty) AS PickedQty, SUM(UsedQty) AS UsedQty "
            sSQL &= ", ProductID, MixName "
            sSQL &= " FROM FML_BatchCardPartsUsed WHERE BatchCardID = " & typBatchPickJob.BatchCardID & " AND IssueNo = " & typBatchPickJob.IssueNo
            sSQL &= " GROUP BY ProductID, MixName"
            sSQL &= ") AS PartsUsed ON FML_BatchPickJobLine.ProductID = PartsUsed.ProductID "
            sSQL &= " AND FML_BatchPickJobLine.MixName = PartsUsed.MixName "
            ' Example: a line with SOHQuantity 30 and parts-used totals picked 30, used 5 gives
            ' 25, which is below 30, so a row is returned and the stock counts as used; picked 30
            ' and used 0 gives 30, which is not below 30, so the line passes.
            sSQL &= " WHERE FML_BatchPickJobLine.BatchPickJobID = " & typBatchPickJob.ID & " AND ("
            sSQL &= " (PartsUsed.PickedQty - PartsUsed.UsedQty) < FML_BatchPickJobLine.SOHQuantity OR PartsUsed.PickedQty IS NULL) "

            dtsResult = typConnection.dbcConnector.GetDataSet(sSQL)

            'if a match is found return True

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                ' An error is treated the same as finding used stock.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False

                    ' Any row returned means at least one line is affected.
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        'Default to returning true so that further processing does not take place
        Return True

    End Function

    ''' <summary>
    ''' Resolves a pick job for a text box: by ID when eSearch is ID, otherwise by PickNumber from
    ''' sCode. On exactly one match it writes back the ID and PickNumber and clears sDescription; no
    ''' match, several matches or an error return False and leave the ByRef values unchanged.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long,
                               ByRef sCode As String,
                               ByRef sDescription As String,
                               ByVal sSearch1 As String,
                               ByVal sSearch2 As String,
                               ByVal eSearch As AdvancedTextBox.eSearchField,
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            Dim dtsDetails As DataSet

            sSQL &= " SELECT "
            sSQL &= "  [FML_BatchPickJob].[ID] "
            sSQL &= ", FML_BatchPickJob.PickNumber "
            sSQL &= " FROM [FML_BatchPickJob] "
            ' The ID search uses lID as passed in; the code search passes sCode through Str2SQL.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [FML_BatchPickJob].[ID] = " & CStr(lID)
            Else
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " PickNumber = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
            End If

            ' This method uses the handler's own database object rather than a connection object,
            ' which is why it is an instance method taking chlHandler.
            dtsDetails = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDetails)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
            End Select

            'Make sure that only one record exists

            If dtsDetails.Tables(0).Rows.Count > 1 Then
                ' Several jobs sharing one PickNumber count as no match, so the caller never gets
                ' an arbitrary one.
                Return False
            End If

            With dtsDetails.Tables(0).Rows(0)
                sCode = .Item("PickNumber").ToString
                ' Pick jobs have no description, so an empty string is always returned.
                sDescription = ""
                lID = CLng(.Item("ID"))
            End With

            Return True
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Determine whether this batch has any active pick jobs
    ''' </summary>
    ''' <param name="lBatchCardID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>True - the batch has active pick jobs
    ''' False- the batch has no active pick jobs</returns>
    ''' <remarks></remarks>
    Public Shared Function BatchHasActivePickJob(ByVal lBatchCardID As Long,
                                                 ByVal typConnection As clsConnectionVars,
                                                 Optional ByRef lPickJobID As Long = -1) As Boolean
        ' Looks for any job on the batch card still in PickGenerated status and, if one exists,
        ' returns its ID through lPickJobID. Errors and exceptions return True, so callers assume
        ' a job exists and do not create another.
        Try
            Dim strSQL As String = ""
            Dim dtsPickJob As DataSet

            ' TOP 1 without ORDER BY means that when a card has several PickGenerated jobs, which
            ' ID comes back is not fixed.
            strSQL = "SELECT TOP 1 ID FROM FML_BatchPickJob WHERE BatchCardID = " & lBatchCardID
            strSQL &= " AND StatusID = " & clsParamVar.GetID(typConnection, "BATCH_PICK_JOB_STATUS", eBatchPickJobStatus.PickGenerated)

            dtsPickJob = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPickJob)
                ' lPickJobID is only written when a row is found; on an error it keeps the
                ' caller's value.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    lPickJobID = CLng(dtsPickJob.Tables(0).Rows(0).Item("ID"))
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return True

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Prints pick jobs for a list of batch cards. With bPrintWithoutPick it prints the cards' pick
    ''' slips directly and creates nothing. Otherwise it checks every card's lock first, then in one
    ''' transaction reuses each card's PickGenerated job or generates a new one, commits, and prints
    ''' only after the commit. A lock on any card or a failure on any card stops the whole run with
    ''' nothing created.
    ''' </summary>
    Public Shared Function BulkPrintBatchPickJobs(ByVal lstBatchCardID As List(Of Long), ByVal bPrintWithoutPick As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal pstSettings As System.Drawing.Printing.PrinterSettings = Nothing) As Boolean

        Try
            Dim lstPickJobsToPrint As New List(Of Long)
            Dim lPickJobID As Long
            Dim bResult As Boolean
            Dim strError As String = ""
            Dim strLockError As String = ""
            Dim strLockUser As String = ""
            Dim strCodes As String = ""
            Dim strCode As String = ""
            ' The batch card instance is only used for its GetDetails, to turn a locked card's ID
            ' into its code for the message.
            Dim typBatchCard As New clsBatchCard

            'if this is not enabled a pick job will automatically be created if one does not exist
            If Not bPrintWithoutPick Then
                ' Same lock type lookup as in CancelBatchPickJob; locks are checked per batch card
                ' ID.
                Dim lRecordTypeID As Long = CLng(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE",
                                                              ManageParameters.SearchParam_Types.NumField1,
                                                              CStr(eRecordLockType.BatchPickJob),
                                                              ManageParameters.SearchParam_SortByTypes.ID))
                'Is this record available to be updated?
                'Firstly check if a lock can be acquired for all of the batch cards
                For iLoop As Integer = 0 To lstBatchCardID.Count - 1
                    ' Every card is checked before anything is written, collecting one message
                    ' line per locked card rather than stopping at the first.
                    If clsRecordLock.CheckLock(lRecordTypeID, lstBatchCardID.Item(iLoop), False, typConnection, strLockUser, "", 0) <> TrueFalseErrorType.False Then 'This record is not lockable- so don't lock it
                        typBatchCard.GetDetails(lstBatchCardID.Item(iLoop), strCode, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                        strCodes &= typConnection.chlHandler.GetMLMessage("clsBatchPickJob_8", {strCode, strLockUser})
                    End If
                Next
                ' All locked cards are reported together in one message and nothing is created.
                If strCodes <> "" Then
                    typConnection.chlHandler.MLMsg_Handler("clsBatchPickJob_9", MsgBoxStyle.Exclamation,
                                                            strCodes)
                    Return False
                End If

                ' One transaction covers every card, so a failure on any card rolls back the jobs
                ' already generated for the others.
                If Not typConnection.dbcConnector.BeginTransaction() Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
                'From the batch cards that are selected create pick jobs.
                For iLoop As Integer = 0 To lstBatchCardID.Count - 1
                    ' Resetting to 0 matters because CreateBatchCardPickJob leaves the ID
                    ' untouched when a card has nothing outstanding; the check below then skips
                    ' such cards.
                    lPickJobID = 0
                    If BatchHasActivePickJob(lstBatchCardID.Item(iLoop), typConnection, lPickJobID) Then
                        lstPickJobsToPrint.Add(lPickJobID)
                        bResult = True
                    Else
                        'Create a new pick job for this batch
                        bResult = CreateBatchCardPickJob(lstBatchCardID.Item(iLoop), lPickJobID, typConnection)
                        ' The first failing card ends the loop, and the rollback below removes
                        ' every job created so far.
                        If Not bResult Then
                            Exit For
                        End If
                        ' Cards with nothing outstanding succeed without a job and are left out of
                        ' the print list.
                        If lPickJobID > 0 Then
                            lstPickJobsToPrint.Add(lPickJobID)
                        End If
                    End If
                Next

                ' An empty card list leaves bResult False, so the empty transaction is rolled back
                ' and False is returned.
                If bResult Then
                    bResult = typConnection.dbcConnector.CommitTransaction()
                End If
                ' The connector's error is reported and cleared before returning False.
                If Not bResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                    Return False
                End If

                ' After a successful commit it is still possible that no card produced a job; the
                ' user is told and nothing is printed.
                If lstPickJobsToPrint.Count = 0 Then
                    typConnection.chlHandler.MLMsg_Handler("clsBatchPickJob_10", MsgBoxStyle.Exclamation)
                    Return False
                End If

                ' Printing happens only after the commit, so every printed job exists in the
                ' database.
                clsBatchPickJobPrint.PrintBatchPickJobs(lstPickJobsToPrint, typConnection, pstSettings)

            Else
                ' This path needs no transaction or lock checks because nothing is written.
                clsBatchPickJobPrint.PrintBulkBatchCardPickSlips(lstBatchCardID, typConnection, pstSettings)

            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Builds the query listing candidate bins for one product in a warehouse from the GetPickBins
    ''' table function, adding the bin location code and description in the current language. Only
    ''' rows with GradeID 0 are kept, and the order decides which bins PopulateBins uses first.
    ''' </summary>
    Private Shared Function GetPickBinsSQL(ByVal lWarehouseID As Long,
                                           ByVal lProductID As Long,
                                           ByVal decSOHQty As Decimal,
                                           ByVal dtePickDate As Date,
                                           ByVal typConnection As clsConnectionVars) As String
        GetPickBinsSQL = ""
        Try
            GetPickBinsSQL &= " SELECT * FROM ("
            GetPickBinsSQL &= "SELECT PickBins.* "
            ' GetSQL_MLField supplies the code and description columns under the aliases
            ' BinLocationCode and BinLocationDesc, drawn from WMS_BinLocation and
            ' WMS_BinLocation_ML.
            GetPickBinsSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
            GetPickBinsSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationDesc")
            ' The arguments are passed to GetPickBins in a fixed order: product, -1, warehouse,
            ' the date part of the pick date, the SOH quantity, then three zeros.
            GetPickBinsSQL &= " FROM dbo.GetPickBins(" & CStr(lProductID)   'PR #3236
            GetPickBinsSQL &= ", " & CStr(-1)   'PR #3236
            GetPickBinsSQL &= ", " & CStr(lWarehouseID)                     'PR #3236
            GetPickBinsSQL &= "," & typConnection.dbcConnector.Date2SQL(dtePickDate.Date) 'PR #3236
            ' The invariant culture writes the quantity with a dot as the decimal separator
            ' whatever the regional settings, so 12.5 is sent as 12.5 and never as 12,5, which SQL
            ' would read as two arguments.
            GetPickBinsSQL &= ", " & decSOHQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
            GetPickBinsSQL &= ", 0, 0, 0) as PickBins "
            GetPickBinsSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = PickBins.BinLocationID "
            GetPickBinsSQL &= " LEFT JOIN WMS_BinLocation_ML ON (WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID "
            GetPickBinsSQL &= " AND WMS_BinLocation_ML.LanguageID = " & CStr(sysInfo.CurrentLanguageID) & ")"
            GetPickBinsSQL &= " WHERE "
            ' The GradeID filter sits inside the derived table, so the outer query only sorts.
            GetPickBinsSQL &= " GradeID = 0 "

            ' Highest PickRating first, then lowest AccessRating, then bin code, which gives a
            ' stable order for bins with equal ratings.
            GetPickBinsSQL &= " ) AS Bins ORDER BY PickRating DESC, AccessRating, BinLocationCode "

        Catch ex As Exception
            ' On an exception the returned LogCriticalError call is executed by PopulateBins in
            ' place of the lookup, which then handles the result like any other dataset.
            GetPickBinsSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
