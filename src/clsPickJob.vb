' Reads, writes, issues, cancels and reverses manufacturing pick jobs by building T-SQL text and
' running it through the shared database connector. The insert and update paths each open one
' transaction and chain the header write, the line save (clsPickJobLine), the optional stock
' issue, the MFG_Job update and the job-process bin refresh. Each step runs only if every earlier
' step returned True, so any False skips the rest, rolls back and reports the connector's stored
' error. IssueStock and UpdateJob start no transaction of their own and run inside the one their
' caller opened. Cancel and reverse first check status, record locks and job state, and show a
' multilingual message for each refusal.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports AdvancedTextBox

''' <summary>
''' Pick job data access class; through iGetDetails it also resolves a pick job by ID or by pick
''' number for lookup controls.
''' </summary>
Public Class clsPickJob : Implements iGetDetails
    Private _chlHandler As Handler
    Private _dbcConnector As iDatabaseInterface
    ''' <summary>
    ''' The instance created here is replaced in the constructor by the parameter manager carried on
    ''' the connection object.
    ''' </summary>
    Private _prmParam As New clsManageParameters
    Private _mlpProcessor As Multilingual.Processor
    ''' <summary>
    ''' Kept so that helper classes (clsMFGJobProcess, clsMFGJob, clsMFGJobPartsUsed) are built on
    ''' the same connection; static helpers instead receive the typConnection argument each method
    ''' is given.
    ''' </summary>
    Private _typConnectionVars As clsConnectionVars

    ''' <summary>
    ''' Every later call uses these copied references, so the connection object must already hold a
    ''' handler, connector, parameter manager and processor.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        _typConnectionVars = typConnection
        _chlHandler = typConnection.chlHandler
        _dbcConnector = typConnection.dbcConnector
        _prmParam = typConnection.prmParameters
        _mlpProcessor = typConnection.mlpProcessor
    End Sub

    ''' <summary>
    ''' Maps row lRow of the first table onto a new cls_MFG_PickJob. On an empty result the object
    ''' keeps its defaults, ID included at 0, which CancelPickJob and ValidateReversePick treat as
    ''' "not found". On a connector error it reports and still returns the default object.
    ''' </summary>
    Public Function Populate_MFG_PickJob(ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_MFG_PickJob
        Dim typTemp As New cls_MFG_PickJob
        Try
            Select Case _dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False

                    ' lRow is narrowed to Integer for the row index; an index past the row count
                    ' throws and is caught below, returning whatever was filled so far.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typTemp.ID = CLng(.Item("ID"))
                        typTemp.PickNumber = .Item("PickNumber").ToString
                        typTemp.JobID = CLng(.Item("JobID"))
                        typTemp.Notes = .Item("Notes").ToString
                        ' Only the three date columns are guarded against DBNull and keep their
                        ' default when null; a null in any other numeric column makes its
                        ' conversion throw into the Catch.
                        If Not IsDBNull(.Item("PickDate")) Then typTemp.PickDate = CDate(.Item("PickDate"))
                        typTemp.EnteredByID = CLng(.Item("EnteredByID"))
                        If Not IsDBNull(.Item("EnteredDate")) Then typTemp.EnteredDate = CDate(.Item("EnteredDate"))
                        If Not IsDBNull(.Item("LastUpdated")) Then typTemp.LastUpdated = CDate(.Item("LastUpdated"))
                        typTemp.LastUserID = CLng(.Item("LastUserID"))
                        typTemp.WarehouseID = CLng(.Item("WarehouseID"))
                        typTemp.StatusID = CLng(.Item("StatusID"))
                        typTemp.PickQty = CDbl(.Item("PickQty"))
                        ' The column holds an integer that is cast to the YesNoType enum, the
                        ' reverse of the CInt used when writing.
                        typTemp.OutstandingFlag = CType(CInt(.Item("OutstandingFlag")), YesNoType)
                    End With
                ' Empty result: nothing is copied, so the caller gets a blank pick job with ID 0.
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTemp
    End Function

    ''' <summary>
    ''' The function name serves as the running success flag: each step overwrites it, so the first
    ''' False stops every later step. Unlike the insert, UpdateJob runs here only when bIsIssue is
    ''' True, so saving without issuing leaves MFG_Job untouched.
    ''' </summary>
    Public Function UpdateMFG_PickJob(ByVal typMFG_PickJob As cls_MFG_PickJob, ByVal bIsIssue As Boolean, ByVal bAllowNegative As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateMFG_PickJob = False
        Try
            Dim sSQL As String = ""
            'update
            Dim typLocation As clsMFGJobProcess = New clsMFGJobProcess(_typConnectionVars)
            ' The SQL is built before the transaction opens, so a failure while building does not
            ' leave a transaction open.
            sSQL = GetSQL_Update_MFG_PickJob(typMFG_PickJob)
            UpdateMFG_PickJob = _dbcConnector.BeginTransaction
            If UpdateMFG_PickJob Then UpdateMFG_PickJob = _dbcConnector.ExecTransaction(sSQL)
            ' Lines are saved on the same connector transaction, so a failed line save undoes the
            ' header update as well.
            If UpdateMFG_PickJob Then UpdateMFG_PickJob = clsPickJobLine.SavePickJobLines(typMFG_PickJob, typConnection, bIsIssue)
            ' Issuing must come after the lines are saved, because IssueStock builds its stock
            ' transactions from the pick job's lines.
            If UpdateMFG_PickJob And bIsIssue Then UpdateMFG_PickJob = IssueStock(typMFG_PickJob, bAllowNegative, typConnection)
            If UpdateMFG_PickJob And bIsIssue Then UpdateMFG_PickJob = UpdateJob(typMFG_PickJob, bIsIssue, False, typConnection)
            If UpdateMFG_PickJob Then UpdateMFG_PickJob = typLocation.UpdateMFG_JobProcessBinID(typMFG_PickJob.JobID, typConnection, 0, 0, 0, 0)
            If UpdateMFG_PickJob Then UpdateMFG_PickJob = _dbcConnector.CommitTransaction
            ' Reached when any step returned False, including a failed BeginTransaction or
            ' CommitTransaction; the connector's last error is what the user sees.
            If Not UpdateMFG_PickJob Then
                _dbcConnector.RollbackTransaction()
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            _dbcConnector.RollbackTransaction()
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Same chain as the update, with two differences: the pick number is generated inside the SQL
    ''' batch, and UpdateJob always runs. With bIsIssue False it marks this new pick as the job's
    ''' ActivePickJobID; with True it clears ActivePickJobID and adds PickQty to PickedQty.
    ''' </summary>
    Public Function InsertMFG_PickJob(ByVal typMFG_PickJob As cls_MFG_PickJob, ByVal bIsIssue As Boolean, ByVal bAllowNegative As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        InsertMFG_PickJob = False
        Try
            Dim sSQL As String = ""
            'insert
            Dim typLocation As clsMFGJobProcess = New clsMFGJobProcess(_typConnectionVars)
            ' The insert text refers to @PickNumber, so it only runs when it follows this DECLARE
            ' in one batch. The number comes from GenerateNumber's subquery with the job number
            ' and "-" as prefix. It is never read back into typMFG_PickJob.PickNumber.
            sSQL = "DECLARE @PickNumber AS NVarchar(20) " & vbCrLf
            sSQL &= "SET @PickNumber = (" & _
                clsCommonFunctions.GenerateNumber(typConnection, "MFG_PICK_JOB", typMFG_PickJob._JobNumber & "-", "", False, "", 0, False) & " )" & vbCrLf
            sSQL &= GetSQL_Insert_MFG_PickJob(typMFG_PickJob)
            InsertMFG_PickJob = _dbcConnector.BeginTransaction
            If InsertMFG_PickJob Then InsertMFG_PickJob = _dbcConnector.ExecTransaction(sSQL)
            ' The new identity is read right after the insert and before the lines are saved and
            ' UpdateJob runs, so both see the new pick job ID.
            If InsertMFG_PickJob Then typMFG_PickJob.ID = _dbcConnector.Identity
            If InsertMFG_PickJob Then InsertMFG_PickJob = clsPickJobLine.SavePickJobLines(typMFG_PickJob, typConnection, bIsIssue)
            If InsertMFG_PickJob And bIsIssue Then InsertMFG_PickJob = IssueStock(typMFG_PickJob, bAllowNegative, typConnection)
            If InsertMFG_PickJob Then InsertMFG_PickJob = UpdateJob(typMFG_PickJob, bIsIssue, False, typConnection)
            If InsertMFG_PickJob Then InsertMFG_PickJob = typLocation.UpdateMFG_JobProcessBinID(typMFG_PickJob.JobID, typConnection, 0, 0, 0, 0)
            If InsertMFG_PickJob Then InsertMFG_PickJob = _dbcConnector.CommitTransaction
            If Not InsertMFG_PickJob Then
                _dbcConnector.RollbackTransaction()
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            _dbcConnector.RollbackTransaction()
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Friend Function GetSQL_Insert_MFG_PickJob(ByVal typMFG_PickJob As cls_MFG_PickJob) As String
        GetSQL_Insert_MFG_PickJob = ""
        Try
            With typMFG_PickJob
                GetSQL_Insert_MFG_PickJob = " INSERT INTO [MFG_PickJob] "
                GetSQL_Insert_MFG_PickJob &= " ( "
                GetSQL_Insert_MFG_PickJob &= "  [PickNumber] "
                GetSQL_Insert_MFG_PickJob &= ", [JobID] "
                GetSQL_Insert_MFG_PickJob &= ", [Notes] "
                GetSQL_Insert_MFG_PickJob &= ", [PickDate] "
                GetSQL_Insert_MFG_PickJob &= ", [EnteredByID] "
                GetSQL_Insert_MFG_PickJob &= ", [EnteredDate] "
                GetSQL_Insert_MFG_PickJob &= ", [LastUpdated] "
                GetSQL_Insert_MFG_PickJob &= ", [LastUserID] "
                GetSQL_Insert_MFG_PickJob &= ", [WarehouseID] "
                GetSQL_Insert_MFG_PickJob &= ", [StatusID] "
                GetSQL_Insert_MFG_PickJob &= ", [PickQty] "
                GetSQL_Insert_MFG_PickJob &= ", [OutstandingFlag] "
                GetSQL_Insert_MFG_PickJob &= " ) "
                GetSQL_Insert_MFG_PickJob &= " VALUES "
                GetSQL_Insert_MFG_PickJob &= " ( "
                GetSQL_Insert_MFG_PickJob &= "  @PickNumber"
                GetSQL_Insert_MFG_PickJob &= ", " & .JobID
                GetSQL_Insert_MFG_PickJob &= ", " & _dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_MFG_PickJob &= ", " & _dbcConnector.Date2SQL(.PickDate)
                GetSQL_Insert_MFG_PickJob &= ", " & .EnteredByID
                GetSQL_Insert_MFG_PickJob &= ", " & _dbcConnector.Date2SQL(.EnteredDate)
                ' LastUpdated comes from the server clock, while EnteredDate is taken from the
                ' object.
                GetSQL_Insert_MFG_PickJob &= ", getdate() "
                GetSQL_Insert_MFG_PickJob &= ", " & .LastUserID
                GetSQL_Insert_MFG_PickJob &= ", " & .WarehouseID
                GetSQL_Insert_MFG_PickJob &= ", " & .StatusID
                GetSQL_Insert_MFG_PickJob &= ", " & .PickQty
                GetSQL_Insert_MFG_PickJob &= ", " & CInt(.OutstandingFlag)
                GetSQL_Insert_MFG_PickJob &= " ) "
            End With
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Builds the UPDATE for one row by ID. EnteredByID and EnteredDate are left out, so they keep
    ''' their inserted values, and LastUpdated is reset from the server clock. For ID 42 the text
    ''' ends with "WHERE [ID] = 42".
    ''' </summary>
    Friend Function GetSQL_Update_MFG_PickJob(ByVal typMFG_PickJob As cls_MFG_PickJob) As String
        GetSQL_Update_MFG_PickJob = ""
        Try
            With typMFG_PickJob
                GetSQL_Update_MFG_PickJob = " UPDATE [MFG_PickJob] "
                GetSQL_Update_MFG_PickJob &= " SET "
                GetSQL_Update_MFG_PickJob &= "  [PickNumber] = " & _dbcConnector.Str2SQL(.PickNumber)
                GetSQL_Update_MFG_PickJob &= ", [JobID] = " & .JobID
                GetSQL_Update_MFG_PickJob &= ", [Notes] = " & _dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_MFG_PickJob &= ", [PickDate] = " & _dbcConnector.Date2SQL(.PickDate)
                GetSQL_Update_MFG_PickJob &= ", [LastUpdated] = getdate() "
                GetSQL_Update_MFG_PickJob &= ", [LastUserID] = " & .LastUserID
                GetSQL_Update_MFG_PickJob &= ", [WarehouseID] = " & .WarehouseID
                GetSQL_Update_MFG_PickJob &= ", [StatusID] = " & .StatusID
                GetSQL_Update_MFG_PickJob &= ", [PickQty] = " & .PickQty
                GetSQL_Update_MFG_PickJob &= ", [OutstandingFlag] = " & CInt(.OutstandingFlag)
                GetSQL_Update_MFG_PickJob &= " WHERE "
                GetSQL_Update_MFG_PickJob &= " [ID] "
                GetSQL_Update_MFG_PickJob &= " = "
                GetSQL_Update_MFG_PickJob &= CStr(.ID)
            End With
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The column list must match the item names read in Populate_MFG_PickJob. sCondition is
    ''' appended as is, so it must begin with a space, as " WHERE [ID] = 5" does; an empty condition
    ''' selects every pick job.
    ''' </summary>
    Friend Function GetSQL_MFG_PickJob(Optional ByVal sCondition As String = "") As String
        GetSQL_MFG_PickJob = ""
        Try
            GetSQL_MFG_PickJob = " SELECT "
            GetSQL_MFG_PickJob &= "  [ID] "
            GetSQL_MFG_PickJob &= ", [PickNumber] "
            GetSQL_MFG_PickJob &= ", [JobID] "
            GetSQL_MFG_PickJob &= ", [Notes] "
            GetSQL_MFG_PickJob &= ", [PickDate] "
            GetSQL_MFG_PickJob &= ", [EnteredByID] "
            GetSQL_MFG_PickJob &= ", [EnteredDate] "
            GetSQL_MFG_PickJob &= ", [LastUpdated] "
            GetSQL_MFG_PickJob &= ", [LastUserID] "
            GetSQL_MFG_PickJob &= ", [WarehouseID] "
            GetSQL_MFG_PickJob &= ", [StatusID] "
            GetSQL_MFG_PickJob &= ", [PickQty] "
            GetSQL_MFG_PickJob &= ", [OutstandingFlag] "
            GetSQL_MFG_PickJob &= " FROM [MFG_PickJob] "
            GetSQL_MFG_PickJob &= sCondition
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns two statements on separate lines: the header delete, then the commitment rollback
    ''' SQL for the same pick job from clsPickJobLine, meant to run as one batch.
    ''' </summary>
    Friend Function GetSQL_Delete_MFG_PickJob(ByVal lPickJobID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_MFG_PickJob = ""
        Try
            GetSQL_Delete_MFG_PickJob = " DELETE [MFG_PickJob] "
            GetSQL_Delete_MFG_PickJob &= " WHERE "
            GetSQL_Delete_MFG_PickJob &= " [ID] = " & lPickJobID & vbCrLf
            GetSQL_Delete_MFG_PickJob &= clsPickJobLine.GetSQL_RollbackCommitments(lPickJobID, typConnection, False)
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the search overload; for ID 15 the clause is " WHERE [ID] = 15". A missing row
    ''' gives a pick job with ID 0.
    ''' </summary>
    Public Function GetMFG_PickJob(ByVal lMFG_PickJobID As Long) As cls_MFG_PickJob
        GetMFG_PickJob = New cls_MFG_PickJob
        Try
            GetMFG_PickJob = GetMFG_PickJob(" WHERE [ID] = " & lMFG_PickJobID)
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only row 0 of the result is mapped, so a clause matching several pick jobs returns just the
    ''' first row the server returns.
    ''' </summary>
    Public Function GetMFG_PickJob(ByVal sSearchClause As String) As cls_MFG_PickJob

        GetMFG_PickJob = New cls_MFG_PickJob
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_PickJob(sSearchClause)
            Dim dtsPickJobs As DataSet = _dbcConnector.GetDataSet(sSQL)
            GetMFG_PickJob = Populate_MFG_PickJob(dtsPickJobs, 0)
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the caller's open transaction. It builds stock transactions from the pick lines
    ''' with the warehouse's WIP bin location as the other side, updates the bin stock levels first
    ''' (passing bAllowNegative through) and then saves one stock transaction record per entry. On
    ''' an exception nothing is assigned, so it returns False.
    ''' </summary>
    Public Function IssueStock(ByVal typPickJob As cls_MFG_PickJob, ByVal bAllowNegative As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim typWarehouse As cls_WMS_Warehouse
            Dim colTransactions As New List(Of cls_WMS_StockTransaction)
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, typPickJob.WarehouseID, True, False)
            colTransactions = clsPickJobLine.PopulateStockTransactions(typPickJob, typWarehouse.WIPBinLocationID, typConnection)

            'minus the picked amounts from the product warehouse bins
            IssueStock = clsProductWarehouseBatchBin.UpdateStockLevels(colTransactions, typConnection, bAllowNegative, False)
            'insert a stocktransaction for each by calling stocktransaction GetSQL inserts
            If IssueStock Then
                ' sSQL is still empty here, so the append acts as a plain assignment.
                sSQL &= clsStockTransaction.SaveStocktransactions(colTransactions, typConnection)
                IssueStock = _dbcConnector.ExecTransaction(sSQL)
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Updates MFG_Job in one of three modes. Save without issue: ActivePickJobID = pick ID.
    ''' Reverse: ActivePickJobID = pick ID and PickedQty reduced by PickQty. Issue: ActivePickJobID
    ''' = 0 and PickedQty increased by PickQty. Parts-used rows are written only for issue or
    ''' reverse, negated for reverse. The job-process bin refresh runs last.
    ''' </summary>
    Private Function UpdateJob(ByVal typPickJob As cls_MFG_PickJob, ByVal bIsIssue As Boolean, ByVal bIsReverse As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim bResult As Boolean
            Dim typPartUsed As cls_MFG_JobPartsUsed
            ' Passed unchanged as the ID argument to GetProdAltUOM; it stays -1 throughout.
            Dim lngJobPartUsedID As Long = -1
            Dim clsPar As New clsMFGJobProcess(_typConnectionVars)
            Dim clsParPartUsed As New clsMFGJobPartsUsed(_typConnectionVars)

            If Not bIsIssue Then
                sSQL = "UPDATE MFG_Job SET ActivePickJobID = " & typPickJob.ID
                If bIsReverse Then
                    ' For PickQty 5 this appends "PickedQty = PickedQty + -5", which the server
                    ' reads as subtracting 5.
                    sSQL = sSQL & ", PickedQty = PickedQty + " & typPickJob.PickQty * -1
                End If
                sSQL = sSQL & " WHERE ID = " & typPickJob.JobID
            Else
                ' Issuing clears ActivePickJobID, so after an issue the job no longer points at a
                ' pick in progress.
                sSQL = "UPDATE MFG_Job SET ActivePickJobID = 0, PickedQty = PickedQty + " & typPickJob.PickQty
                sSQL = sSQL & " WHERE ID = " & typPickJob.JobID
            End If
            bResult = _dbcConnector.ExecTransaction(sSQL)

            'Update MFG_JobPartsUsed. write a record for each picked batch bin and non inventory product


            If bResult And (bIsIssue Or bIsReverse) Then
                ' Writes one parts-used row per batch-bin line. The Exit For inside the inner loop
                ' only leaves that loop, so the check after it is what stops the outer loop on
                ' failure.
                For lngX As Integer = 0 To typPickJob.PickJobLines.Count - 1
                    For lngY As Integer = 0 To typPickJob.PickJobLines(lngX).BatchBinLines.Count - 1
                        With typPickJob.PickJobLines(lngX)
                            typPartUsed = PopulateJobPartUsed(typPickJob.JobID, .BatchBinLines(lngY), typConnection)

                            If bIsReverse Then
                                ' For a reversal the same quantities are written negated, so the
                                ' sums in MFG_JobPartsUsed net back to what they were before the
                                ' issue.
                                typPartUsed.PickedQty *= -1
                            End If
                            sSQL = clsParPartUsed.GetSQL_SavePartsUsed(typPartUsed)

                            bResult = _dbcConnector.ExecTransaction(sSQL)

                            If Not bResult Then Exit For
                        End With
                    Next
                    If Not bResult Then Exit For

                    ' Non-inventory products have no batch-bin stock, so one row per pick line is
                    ' written from the line's SOHQuantity without batch, grade or date details.
                    ' The Exit For at its end leaves the outer loop.
                    If typPickJob.PickJobLines(lngX)._ProductNonInv = YesNoType.Yes Then
                        With typPickJob.PickJobLines(lngX)
                            typPartUsed = New cls_MFG_JobPartsUsed
                            typPartUsed.JobID = typPickJob.JobID
                            typPartUsed.ProductID = .ProductID
                            typPartUsed.PickedQty = CDec(.SOHQuantity)

                            If bIsReverse Then
                                typPartUsed.PickedQty *= -1
                            End If

                            ' The unit is the product's alternate UOM record that matches its
                            ' stock-on-hand UOM, the same lookup PopulateJobPartUsed uses.
                            typPartUsed.UOMID = clsProdAltUOM.GetProdAltUOM(typConnection, lngJobPartUsedID, .ProductID, clsProduct.GetProductSOH_UOMID(.ProductID, typConnection)).ID
                            sSQL = clsParPartUsed.GetSQL_SavePartsUsed(typPartUsed)

                            bResult = _dbcConnector.ExecTransaction(sSQL)

                            If Not bResult Then Exit For
                        End With
                    End If
                Next
            End If

            If bResult Then bResult = clsPar.UpdateMFG_JobProcessBinID(typPickJob.JobID, typConnection, 0, 0, 0, 0)

            ' On an exception the Catch sets the result to False.
            Return bResult
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            UpdateJob = False
        End Try
    End Function

    ''' <summary>
    ''' Copies a picked batch bin's product, batch, grade and dates into a new parts-used record.
    ''' PickedQty is SOHQuantity converted to Decimal, so the quantity is stored in the
    ''' stock-on-hand unit named by the resolved UOMID. On an exception the partly filled record is
    ''' returned.
    ''' </summary>
    Private Function PopulateJobPartUsed(ByVal lJobID As Long, ByVal typPickJobBin As cls_MFG_PickJobBatchBin, ByVal typConnection As clsConnectionVars) As cls_MFG_JobPartsUsed
        PopulateJobPartUsed = New cls_MFG_JobPartsUsed
        Try
            Dim lngJobPartUsedID As Long = -1

            With PopulateJobPartUsed
                .JobID = lJobID
                .ProductID = typPickJobBin.ProductID
                .SerialBatch = typPickJobBin.SerialBatch
                .GradeID = typPickJobBin.GradeID
                .UseByDate = typPickJobBin.UseByDate
                .MfgDate = typPickJobBin.MfgDate
                .PickedQty = CDec(typPickJobBin.SOHQuantity)

                .UOMID = clsProdAltUOM.GetProdAltUOM(typConnection, lngJobPartUsedID, .ProductID, clsProduct.GetProductSOH_UOMID(.ProductID, typConnection)).ID

            End With
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Cancels a pick that has not been issued. It refuses when the pick is missing, its status is
    ''' not PickGenerated or the job is locked. It then runs one batch that rolls back the line
    ''' commitments, clears the job's ActivePickJobID and deletes the header, and refreshes the
    ''' job-process bins afterwards.
    ''' </summary>
    Public Function CancelPickJob(ByVal lPickJobID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sUserName As String = ""
            Dim bResult As Boolean
            Dim clsPar As New clsMFGJobProcess(_typConnectionVars)
            ' The job lock type ID is found through the parameter manager from the Job_MFG
            ' record-lock enum, the same lookup ValidateReversePick uses.
            Dim lngJobLockType As Long = CLng(_prmParam.GetParamID("RECORD_LOCK_TYPE",
                                     SearchParam_Types.NumField1,
                                     eRecordLockType.Job_MFG,
                                     SearchParam_SortByTypes.ID))

            Dim typPickJob As cls_MFG_PickJob = GetMFG_PickJob(lPickJobID)

            'May not be canceled if this pick is already issued
            If typPickJob.ID = 0 Then
                _chlHandler.MLMsg_Handler("clsPickJob_1", MsgBoxStyle.Exclamation)
                Return False
            End If

            If typPickJob.StatusID <> clsPickJobStatusVar.GetValue(eBatchPickJobStatus.PickGenerated, typConnection) Then
                _chlHandler.MLMsg_Handler("clsPickJob_2", MsgBoxStyle.Exclamation)
                Return False
            End If

            'Imposible to pick if record(s) are locked
            If clsRecordLock.CheckLock(lngJobLockType, typPickJob.JobID, False, typConnection, sUserName, "", 0) <> TrueFalseErrorType.False Then
                _chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, sUserName)
                Return False
            End If

            'Rollback commitments to add stock to stock level 
            Dim sSQL As String = ""
            sSQL = clsPickJobLine.GetSQL_RollbackCommitments(lPickJobID, typConnection, False) & vbCrLf
            ' The statements are joined with a space rather than a separator; T-SQL accepts
            ' several statements in one batch, so the rollback, job update and delete run together
            ' in CompleteTransaction.
            sSQL &= "UPDATE MFG_Job SET ActivePickJobID = 0 WHERE ID = " & typPickJob.JobID
            sSQL &= " DELETE FROM Mfg_PickJob WHERE ID = " & lPickJobID

            bResult = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

            'Remove reservation of the picked qty
            If bResult Then bResult = clsPar.UpdateMFG_JobProcessBinID(typPickJob.JobID, typConnection, 0, 0, 0, 0)

            Return bResult

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception.
        Return False
    End Function

    ''' <summary>
    ''' Undoes an issued pick. Validation and loading the lines happen before the transaction opens.
    ''' Inside it, in order: job commitments are rolled back, the pick status goes back to
    ''' PickGenerated, stock is reversed, reservations are updated, UpdateJob runs in reverse mode
    ''' and commitments are re-applied. The job's commitments are removed and re-applied around the
    ''' changes, so they are worked out again from the reversed state.
    ''' </summary>
    Public Function ReversePick(ByVal lPickJobID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            'Insert a new transaction with the opposite of everything
            Dim bResult As Boolean
            Dim sSQL As String = ""
            Dim typPickJob As cls_MFG_PickJob
            Dim colTransactions As New List(Of cls_WMS_StockTransaction)
            Dim typWarehouse As cls_WMS_Warehouse
            Dim lngI As Integer
            Dim typJob As cls_MFG_Job
            Dim clsJob As New clsMFGJob(_typConnectionVars)

            typPickJob = GetMFG_PickJob(lPickJobID)
            'Get the commitments
            typJob = clsJob.GetMFG_Job(typPickJob.JobID, False, True)
            'Make sure the pick can be reversed
            If Not ValidateReversePick(typPickJob, typConnection) Then Return False
            'Populate pick job lines
            If Not clsPickJobLine.PopulatePickJobLines(typPickJob, typConnection) Then Return False

            'Start Transaction
            bResult = _dbcConnector.BeginTransaction

            'Rollback commitments
            If bResult Then
                ' Commitments are rolled back before any stock or status change, and
                ' ReApplyCommittments at the end restores them.
                sSQL = clsJob.GetSQL_RollbackLinesCommit(typJob, False)
                bResult = _dbcConnector.ExecTransaction(sSQL)
            End If

            'Update pick job status
            If bResult Then
                sSQL = "UPDATE MFG_PickJob SET StatusID = " & clsPickJobStatusVar.GetValue(eBatchPickJobStatus.PickGenerated, typConnection) & vbCrLf
                sSQL &= " WHERE ID = " & typPickJob.ID & vbCrLf
                bResult = _dbcConnector.ExecTransaction(sSQL)
            End If

            'Reverse stock
            If bResult Then
                ' Builds the same stock transactions IssueStock built, then negates them: a
                ' transaction with Qty 3 and TransactionQty 3 becomes -3 and -3, moving stock back
                ' out of the WIP bin.
                typWarehouse = clsWarehouse.GetWarehouse(typConnection, typPickJob.WarehouseID, True, False)
                colTransactions = clsPickJobLine.PopulateStockTransactions(typPickJob, typWarehouse.WIPBinLocationID, typConnection)
                For lngI = 0 To colTransactions.Count - 1
                    colTransactions(lngI).Qty *= -1
                    colTransactions(lngI).TransactionQty *= -1
                Next

                'Insert transactions
                sSQL = clsStockTransaction.SaveStocktransactions(colTransactions, typConnection)
                ' Here the transaction records are saved before the stock levels change, the
                ' reverse of IssueStock's order.
                bResult = _dbcConnector.ExecTransaction(sSQL)

                'reverse stock 
                If bResult Then bResult = clsProductWarehouseBatchBin.UpdateStockLevels(colTransactions, typConnection, False, False)
            End If

            'Update pick job line reservations
            If bResult Then bResult = clsPickJobLine.UpdateReservations(typPickJob.PickJobLines, typConnection)

            'Update the picked/issued qty
            If bResult Then bResult = UpdateJob(typPickJob, False, True, typConnection)

            'Re-apply commitments
            If bResult Then bResult = clsJob.ReApplyCommittments(typJob, False)

            'Commit the transaction
            If bResult Then bResult = _dbcConnector.CommitTransaction
            If Not bResult Then
                _dbcConnector.RollbackTransaction()
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The stored error is cleared after reporting so a later call does not report it
                ' again.
                _dbcConnector.ClearErrorException()
                Return False
            End If

            Return bResult

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' In this Catch the error is reported before the rollback, and the stored error is
            ' then cleared as in the failure branch above.
            _dbcConnector.RollbackTransaction()
            _dbcConnector.ClearErrorException()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Runs the reversal checks in order and shows a message for the first one that fails: pick
    ''' exists, status Issued, job not locked, job not in put-away, no active pick on the job, and
    ''' no picked stock already used. Only when all pass does it return True; an exception returns
    ''' False.
    ''' </summary>
    Private Function ValidateReversePick(ByVal typPickJob As cls_MFG_PickJob, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sErrMsg As String = ""
            Dim sSQL As String = ""
            Dim dtsResult As DataSet
            Dim clsJob As New clsMFGJob(_typConnectionVars)

            'May not be reversed if this pick is not issued
            If typPickJob.ID = 0 Then
                _chlHandler.MLMsg_Handler("clsPickJob_3", MsgBoxStyle.Exclamation)
                Return False
            End If

            If typPickJob.StatusID <> clsPickJobStatusVar.GetValue(eBatchPickJobStatus.Issued, typConnection) Then
                _chlHandler.MLMsg_Handler("clsPickJob_4", MsgBoxStyle.Exclamation)
                Return False
            End If
            'Imposible to reverse if record(s) are locked
            Dim lngLockType As Long = CLng(_prmParam.GetParamID("RECORD_LOCK_TYPE",
                                                           SearchParam_Types.NumField1,
                                                           eRecordLockType.Job_MFG,
                                                           SearchParam_SortByTypes.ID))
            If clsRecordLock.CheckLock(lngLockType, typPickJob.JobID, False, typConnection, sErrMsg, "", 0) <> TrueFalseErrorType.False Then
                _chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, sErrMsg)
                Return False
            End If

            'Dont reverse if the MFG_Job is in put away
            If clsJob.IsJobInPutaway(typPickJob.JobID) Then
                _chlHandler.MLMsg_Handler("clsPickJob_7", MsgBoxStyle.Exclamation)
                Return False
            End If

            'Dont reverse pick if there is an active pick
            sSQL = "SELECT ActivePickJobID FROM MFG_Job WHERE ID = " & typPickJob.JobID & " AND ActivePickJobID <> 0 "
            dtsResult = _dbcConnector.GetDataSet(sSQL)

            Select Case _dbcConnector.DatasetIsEmpty(dtsResult)
                Case TrueFalseErrorType.True
                ' A query error is reported but does not refuse; control goes on to the used-stock
                ' check.
                Case TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    'There is an active pick job for this MFG_Job
                    _chlHandler.MLMsg_Handler("clsPickJob_5", MsgBoxStyle.Exclamation)
                    Return False
            End Select
            'Dont reverse if any of the picked stock is issued to job. Issue only applies to stock not non inv products
            If IsPickedStockUsed(typPickJob) Then
                _chlHandler.MLMsg_Handler("clsPickJob_6", MsgBoxStyle.Exclamation)
                Return False
            End If
            Return True
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' For each product on this pick, compares what the job still holds in WIP (sum picked minus
    ''' sum used in MFG_JobPartsUsed) with the quantity on this pick's lines. Example: picked 10,
    ''' used 4 gives JobWIPQty 6; a line quantity of 10 is more than 6, so a row comes back and the
    ''' stock counts as used. It returns False only when the query succeeds with no rows.
    ''' </summary>
    Private Function IsPickedStockUsed(ByVal typPickJob As cls_MFG_PickJob) As Boolean
        Try

            Dim sSQL As String = ""
            Dim ds As DataSet

            sSQL = " SELECT TOP 1 * FROM "
            sSQL &= " ("
            sSQL &= " SELECT "
            sSQL &= " SUM(MFG_JobPartsUsed.PickedQty) - SUM(MFG_JobPartsUsed.UsedQty) AS JobWIPQty"
            sSQL &= " ,(SELECT SUM(MFG_PJL.SOHQuantity) FROM MFG_PickJobLine MFG_PJL "
            ' The correlated subquery totals SOHQuantity over this pick's lines for the same
            ' product, giving the quantity a full reversal would take back out.
            sSQL = sSQL & "   where MFG_PJL.ProductID = MFG_JobPartsUsed.ProductID AND MFG_PJL.PickJobID = " & typPickJob.ID & ") AS PickJobLineQty"
            sSQL &= " FROM MFG_JobPartsUsed"
            sSQL = sSQL & " INNER JOIN MFG_PickJobLine ON MFG_PickJobLine.PickJobID = " & typPickJob.ID
            sSQL &= " AND MFG_PickJobLine.ProductID = MFG_JobPartsUsed.ProductID "
            sSQL = sSQL & " AND MFG_JobPartsUsed.JobID = " & typPickJob.JobID
            sSQL &= " GROUP BY MFG_JobPartsUsed.ProductID, MFG_PickJobLine.SOHQuantity"
            sSQL &= " )"
            sSQL &= " AS ResultSet"
            sSQL &= " WHERE JobWIPQty < PickJobLineQty"

            ds = _dbcConnector.GetDataSet(sSQL)

            'Return false if none of the picked stock is used
            Select Case _dbcConnector.DatasetIsEmpty(ds)

                Case TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A query error is treated as "used", which blocks the reversal rather than
                    ' allowing it.
                    Return True

                Case TrueFalseErrorType.False
                    'picked stock is used
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select


        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after an exception; it also answers "used".
        Return True
    End Function

    ''' <summary>
    ''' Checks whether any pick job for the job still has status PickGenerated. The status ID comes
    ''' from clsParamVar.GetID rather than clsPickJobStatusVar.GetValue, which the cancel and
    ''' reverse checks use. Errors and exceptions return True, so callers act as if an active pick
    ''' exists.
    ''' </summary>
    Public Function JobHasActivePickJob(ByVal lJobID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim ds As DataSet

            sSQL = "SELECT TOP 1 ID FROM MFG_PickJob WHERE JobID = " & lJobID
            sSQL &= " AND StatusID = " & clsParamVar.GetID(typConnection, "MFG_PICK_JOB_STATUS", eBatchPickJobStatus.PickGenerated)
            ds = _dbcConnector.GetDataSet(sSQL)

            'Return false if no active pick job for the given job id
            Select Case _dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    'active pick job
                    Return True
            End Select
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Lookup for iGetDetails: searching by ID filters on lID, and searching by Code filters on
    ''' PickNumber = sCode. Only a single match fills the ByRef outputs; no match, several matches
    ''' or an error return False and leave them as they were. Errors are reported through the
    ''' class's own handler.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                               ByVal sSearch1 As String, ByVal sSearch2 As String, eSearch As eSearchField,
                               chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails

        Dim dtsPickJobs As DataSet

        Try
            Dim sSQL As String = ""

            ' sSQL starts empty, so += here builds the same text as &= does.
            sSQL += " SELECT "
            sSQL += "  [MFG_PickJob].[ID] "
            sSQL += ", MFG_PickJob.PickNumber "

            sSQL += " FROM [MFG_PickJob] "

            Select Case eSearch
                Case eSearchField.ID
                    sSQL &= " WHERE [MFG_PickJob].[ID] = " & lID
                Case Else

                    sSQL += " WHERE "

                    Select Case eSearch

                        Case eSearchField.Code
                            sSQL &= " PickNumber = " & _dbcConnector.Str2SQL(sCode)
                    End Select

            End Select
            dtsPickJobs = _dbcConnector.GetDataSet(sSQL)

            Select Case _dbcConnector.DatasetIsEmpty(dtsPickJobs)
                Case TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                ' No pick job matches, so nothing is changed and the caller gets False.
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False

                    ' Several pick jobs sharing a pick number make the match ambiguous, so no
                    ' single result is returned.
                    If dtsPickJobs.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    sCode = dtsPickJobs.Tables(0).Rows(0).Item("PickNumber").ToString
                    ' Pick jobs have no description column, so the description is always returned
                    ' empty.
                    sDescription = "" 'no description available
                    lID = CLng(dtsPickJobs.Tables(0).Rows(0).Item("ID"))
                    Return True
            End Select

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function
End Class
