' Loads manufacturing job records from a DataSet row into cls_MFG_Job objects and writes changed
' jobs back with SQL through the shared connector. Each update method opens its own transaction
' unless the caller passes bWithinTxn, then commits on success or rolls back and reports the
' connector's exception. UpdateMFG_Job saves the job row, then stock through SaveJobData, and
' after commit runs MatchReplacements for started or part-allocated jobs. UpdateMFG_JobOnly can
' link a newly typed chassis, saves the row, relinks the chassis and pushes it to sub jobs, flags
' date recalculation, and after commit refreshes work centres. Fields ending in 0 carry values
' between these methods and their helpers, so an instance holds state from one call to the next,
' and errors go to the handler instead of being thrown.
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports DBConnector
Imports icsSync

Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails

    Private _dteLastDate As Date
    Private _iNumDigitsRounding As Integer = -1

    'LinkToChassis
    Private _lParentJobID0 As Long = 0L
    ''' <summary>
    ''' UpdateMFG_JobOnly fills this and the next field, along with _lProductID, just before calling
    ''' LinkToChassis with zero IDs for a new chassis number.
    ''' </summary>
    Private _sParentJobNumber0 As String = " "
    Private _sRunReference0 As String = " "
    ''' <summary>
    ''' Read back by UpdateMFG_JobOnly after LinkToChassis succeeds and used as the job's new
    ''' ChassisID, so LinkToChassis must leave the new chassis ID here.
    ''' </summary>
    Private _lChassisID0 As Long = 0L
    Private _lRunNumber0 As Long = 0L

    'MatchReplacements
    Private _lParentJobID As Long = 0L
    Private _lExternalJobID0 As Long = 0L

    'SaveJobData
    Private _dStartDate0 As Date
    Private _dEndDate0 As Date
    Private _lProductID As Long = 0L
    Private _bCreateAllLevels As Boolean = False

    Private _lWorkCentreIDDays As Long = -1L
    Private _lWarehouseIDDays As Long = -1L
    Private _typShiftDays As New cls_Shift

    Private _hstUnavailDates As New Hashtable

    Private _dShiftHours As Decimal = 0D
    Private _dteShiftStartTime, _dteShiftFinishTime As Date

    'Standard Connection variables
    Private _chlHandler As Handler
    Private _dbcConnector As iDatabaseInterface
    Private _prmParam As New ManageParameters.clsManageParameters
    Private _mlpProcessor As Multilingual.Processor

    Private _typConnection As clsConnectionVars

    ''' <summary>
    ''' Copies the handler, connector, parameter manager and language processor out of the
    ''' connection. Instance methods use these cached fields, while the shared Populate_MFG_Job and
    ''' the typConnection-taking methods use the connection they are given. The _prmParam created by
    ''' its initializer is replaced here.
    ''' </summary>
    Sub New(typConnection As clsConnectionVars)
        _typConnection = typConnection

        _chlHandler = typConnection.chlHandler
        _dbcConnector = typConnection.dbcConnector
        _prmParam = typConnection.prmParameters
        _mlpProcessor = typConnection.mlpProcessor

    End Sub

    ''' <summary>
    ''' Fills a new cls_MFG_Job from row lRow (default 0) of the first table, but only when
    ''' DatasetIsEmpty reports False. On an empty dataset it returns an object with default values.
    ''' On a connector error, or an exception, the error is reported and the object is returned
    ''' anyway, possibly only partly filled. The caller gets no failure flag, so it cannot tell a
    ''' missing row from a real job by the result alone.
    ''' </summary>
    Public Shared Function Populate_MFG_Job(typConnection As clsConnectionVars, dtsDataset As DataSet, Optional lRow As Long = 0) As cls_MFG_Job


        Dim typMFG_Job_Retn As New cls_MFG_Job

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.False

                    ' lRow goes through CInt, so it must fit in an Integer and name an existing
                    ' row. Otherwise the exception is caught below and the object stays as filled
                    ' so far.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typMFG_Job_Retn.ID = CLng(.Item("ID"))

                        typMFG_Job_Retn.JobNumber = .Item("JobNumber").ToString

                        typMFG_Job_Retn.ProductID = CLng(.Item("ProductID"))
                        typMFG_Job_Retn.BOMID = CLng(.Item("BOMID"))
                        typMFG_Job_Retn.RoutingID = CLng(.Item("RoutingID"))
                        typMFG_Job_Retn.SpecialJobFlag = CInt(.Item("SpecialJobFlag"))
                        typMFG_Job_Retn.Quantity = CDbl(.Item("Quantity"))
                        typMFG_Job_Retn.OriginalQuantity = CDbl(.Item("OriginalQuantity"))

                        ' Only the date columns are checked for DBNull and left at their default
                        ' when null. A DBNull in any numeric column makes CLng, CDbl or CInt
                        ' throw, which ends the copy early.
                        If Not IsDBNull(.Item("DateEntered")) Then typMFG_Job_Retn.DateEntered = CDate(.Item("DateEntered"))
                        If Not IsDBNull(.Item("JobDate")) Then typMFG_Job_Retn.JobDate = CDate(.Item("JobDate"))
                        If Not IsDBNull(.Item("DateRequired")) Then typMFG_Job_Retn.DateRequired = CDate(.Item("DateRequired"))
                        If Not IsDBNull(.Item("DateCompleted")) Then typMFG_Job_Retn.DateCompleted = CDate(.Item("DateCompleted"))
                        If Not IsDBNull(.Item("ScheduledStartDate")) Then typMFG_Job_Retn.ScheduledStartDate = CDate(.Item("ScheduledStartDate"))
                        If Not IsDBNull(.Item("ScheduledFinishDate")) Then typMFG_Job_Retn.ScheduledFinishDate = CDate(.Item("ScheduledFinishDate"))
                        typMFG_Job_Retn.WarehouseID = CLng(.Item("WarehouseID"))
                        typMFG_Job_Retn.FGWarehouseID = CLng(.Item("FGWarehouseID"))
                        typMFG_Job_Retn.BudgetHours = CDbl(.Item("BudgetHours"))
                        typMFG_Job_Retn.BudgetAmount = CDbl(.Item("BudgetAmount"))
                        typMFG_Job_Retn.ActualHours = CDbl(.Item("ActualHours"))
                        typMFG_Job_Retn.ActualHoursEntered = CDbl(.Item("ActualHoursEntered"))
                        typMFG_Job_Retn.LabourRate = CDbl(.Item("LabourRate"))
                        typMFG_Job_Retn.ActualAmount = CDbl(.Item("ActualAmount"))
                        typMFG_Job_Retn.DebitMaterial = CType(CInt(.Item("DebitMaterial")), YesNoType)
                        typMFG_Job_Retn.CreditFinishedGoods = CType(CInt(.Item("CreditFinishedGoods")), YesNoType)
                        typMFG_Job_Retn.StatusID = CLng(.Item("StatusID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then typMFG_Job_Retn.LastUpdated = CDate(.Item("LastUpdated"))
                        typMFG_Job_Retn.LastUserID = CLng(.Item("LastUserID"))
                        typMFG_Job_Retn.EnteredByID = CLng(.Item("EnteredByID"))

                        typMFG_Job_Retn.Drawing = .Item("Drawing").ToString
                        typMFG_Job_Retn.Notes = .Item("Notes").ToString

                        typMFG_Job_Retn.OutstandingQuantity = CDbl(.Item("OutstandingQuantity"))
                        typMFG_Job_Retn.CompletedQuantity = CDbl(.Item("CompletedQuantity"))
                        typMFG_Job_Retn.RunNumber = CInt(.Item("RunNumber"))
                        typMFG_Job_Retn.RunReference = .Item("RunReference").ToString
                        typMFG_Job_Retn.PrintVersion = CInt(.Item("PrintVersion"))

                        typMFG_Job_Retn.SalesOrderLineID = CLng(.Item("SalesOrderLineID"))

                        typMFG_Job_Retn.TotalLabourCost = CDbl(.Item("TotalLabourCost"))
                        typMFG_Job_Retn.TotalOverheadCost = CDbl(.Item("TotalOverheadCost"))
                        typMFG_Job_Retn.TotalMaterialCost = CDbl(.Item("TotalMaterialCost"))
                        typMFG_Job_Retn.TotalExternalProcCost = CDbl(.Item("TotalExternalProcCost"))

                        If Not IsDBNull(.Item("LastCompletionDate")) Then typMFG_Job_Retn.LastCompletionDate = CDate(.Item("LastCompletionDate"))
                        typMFG_Job_Retn.ActivePickJobID = CLng(.Item("ActivePickJobID"))
                        typMFG_Job_Retn.PickedQty = CDbl(.Item("PickedQty"))
                        typMFG_Job_Retn.WorkCentreID = CLng(.Item("WorkCentreID"))
                        typMFG_Job_Retn.ParentJobID = CLng(.Item("ParentJobID"))
                        typMFG_Job_Retn.TopMostJobID = CLng(.Item("TopMostJobID"))

                        typMFG_Job_Retn.ChassisID = CLng(.Item("ChassisID"))
                        typMFG_Job_Retn.ExternalJobID = CLng(.Item("ExternalJobID"))
                        typMFG_Job_Retn.RequestCompletion = CInt(.Item("RequestCompletion"))

                        If Not IsDBNull(.Item("RequestCompletionDate")) Then typMFG_Job_Retn.RequestCompletionDate = CDate(.Item("RequestCompletionDate"))
                        typMFG_Job_Retn.RequestCompletionUserID = CLng(.Item("RequestCompletionUserID"))
                        typMFG_Job_Retn.UseParentWorkCentre = CType(CInt(.Item("UseParentWorkCentre")), YesNoType)
                        typMFG_Job_Retn.RequireDateRecalc = CType(CInt(.Item("RequireDateRecalc")), YesNoType)
                        typMFG_Job_Retn.IsRunReleased = CType(CInt(.Item("isRunReleased")), YesNoType)
                        typMFG_Job_Retn.ProductionSequence = CLng(.Item("ProductionSequence"))
                        typMFG_Job_Retn.RunJobSequence = CLng(.Item("RunJobSequence"))

                        ' These snapshots record the values as loaded so later saves can compare
                        ' against them. For example, _PreviousChassisID is passed to LinkToChassis
                        ' as the old chassis when UpdateMFG_JobOnly saves.
                        typMFG_Job_Retn._PreviousStatusID = CLng(.Item("StatusID"))
                        typMFG_Job_Retn._PreviousFGWarehouseID = CLng(.Item("FGWarehouseID"))
                        typMFG_Job_Retn._PreviousWarehouseID = CLng(.Item("WarehouseID"))
                        typMFG_Job_Retn._PreviousQuantity = CDbl(.Item("Quantity"))

                        typMFG_Job_Retn._PreviousOutstanding = CDbl(.Item("OutstandingQuantity"))
                        typMFG_Job_Retn._PreviousChassisID = CLng(.Item("ChassisID"))
                        ' A single space means no new chassis number. UpdateMFG_JobOnly only links
                        ' a new chassis when this value compares greater than a single space.
                        typMFG_Job_Retn._NewChassisNo = " "

                    End With
                ' The connector reports an error instead of emptiness. Its stored exception is
                ' passed to the handler, and the default object is still returned.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_Job_Retn

    End Function

    ''' <summary>
    ''' Saves the job row and then its stock movements as one unit: if SaveJobData fails, the row
    ''' update is rolled back with it. That holds unless bWithinTxn is True, in which case the
    ''' caller owns the transaction, its commit and its rollback. Returns True only when every step,
    ''' including the commit, succeeded.
    ''' </summary>
    Public Function UpdateMFG_Job(typMFG_Job As cls_MFG_Job, bAllowNegativeStock As Boolean, dtsVarAllocate As DataSet, dtvParts As DataView, Optional dtvCompleteJob As DataView = Nothing, Optional bIsComplete As Boolean = False, Optional bWithinTxn As Boolean = False) As Boolean

        Dim bSuccess As Boolean = False
        Dim bDoTransaction As Boolean

        Try
            ' Status IDs come from parameter lookups, not fixed numbers. Each is the NumField1
            ' value stored for the enum member under MFG_JOB_STATUS.
            Dim lClosedStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.CLOSED, ManageParameters.ReturnTypes.NumField1, False)
            Dim lStartedStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.STARTED, ManageParameters.ReturnTypes.NumField1, False)
            Dim lPartsAllocatedStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.PART_ALLOCATED, ManageParameters.ReturnTypes.NumField1, False)

            Dim sSQL As String = ""
            _lParentJobID0 = typMFG_Job.ID


            ' A transaction is opened only when the caller has not started one. If it cannot be
            ' opened, the error is reported and nothing is written.
            If bWithinTxn = False Then
                bDoTransaction = _dbcConnector.BeginTransaction

                If bDoTransaction = False Then
                    _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
            End If

            ' update MFG_JOB Table

            sSQL = GetSQL_Update_MFG_Job(typMFG_Job)
            ' Each later step runs only while bSuccess stays True, so a failed row update skips
            ' the stock update.
            bSuccess = _dbcConnector.ExecTransaction(sSQL)

            ' Always True here, so this path always asks SaveJobData to update stock.
            Dim bUpdateStock As Boolean = True

            'update the Stock
            If bSuccess = True Then
                bSuccess = SaveJobData(typMFG_Job, bAllowNegativeStock, dtsVarAllocate, dtvParts, dtvCompleteJob, bIsComplete, bUpdateStock)
            End If

            ' A failed commit also lands in the rollback branch, because bSuccess takes the
            ' commit's result.
            If bWithinTxn = False Then
                If bSuccess = True Then bSuccess = _dbcConnector.CommitTransaction
                If bSuccess = False Then
                    _dbcConnector.RollbackTransaction()
                    If _dbcConnector.GetErrorException IsNot Nothing Then
                        _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If

            ' Runs after the commit, so when this method owns the transaction, MatchReplacements
            ' works outside it. Its result does not change the return value. Completion calls and
            ' closed jobs skip it, and only started or part-allocated jobs reach it.
            If (bSuccess And Not bIsComplete And typMFG_Job.StatusID <> lClosedStatusID) Then
                If typMFG_Job.StatusID = lStartedStatusID Or typMFG_Job.StatusID = lPartsAllocatedStatusID Then
                    MatchReplacements(typMFG_Job.ID, bWithinTxn)
                End If
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        UpdateMFG_Job = bSuccess

    End Function

    ''' <summary>
    ''' Copies the job's ChassisID, RunReference and isRunReleased onto every job whose ParentJobID
    ''' or TopMostJobID is this job. This keeps a whole run's chassis in line with its top job.
    ''' Transaction handling follows the same pattern as UpdateMFG_Job.
    ''' </summary>
    Public Function UpdateMFG_SubJobs(typMFG_Job As cls_MFG_Job, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
        'Change the ChassisID on a Run if  changed at job level

        Dim bSuccess As Boolean = False
        Dim bDoTransaction As Boolean

        Try

            Dim sSQL As String = ""

            If bWithinTxn = False Then

                bDoTransaction = _dbcConnector.BeginTransaction

                If bDoTransaction = False Then
                    _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If

            End If

            sSQL = "UPDATE MFG_JOB SET ChassisID = " & typMFG_Job.ChassisID
            ' Single quotes are doubled so a reference such as A'1 is stored as the literal A'1,
            ' not taken as the end of the string.
            sSQL &= " , RunReference = '" & Replace(typMFG_Job.RunReference, "'", "''") & "'"

            sSQL &= " , isRunReleased = " & typMFG_Job.IsRunReleased

            sSQL &= " WHERE ( ParentJobID = " & typMFG_Job.ID & " OR TopMostJobID = " & typMFG_Job.ID & " )"
            ' Leaves out the job itself, whose own row is written separately by
            ' GetSQL_Update_MFG_Job.
            sSQL &= " AND ID <> " & typMFG_Job.ID

            bSuccess = _dbcConnector.ExecTransaction(sSQL)

            If bWithinTxn = False Then

                If bSuccess = True Then bSuccess = _dbcConnector.CommitTransaction

                If bSuccess = False Then

                    _dbcConnector.RollbackTransaction()
                    If _dbcConnector.GetErrorException IsNot Nothing Then
                        _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        ' Clears the stored exception after reporting it, so later checks of
                        ' GetErrorException do not report the same failure again.
                        _dbcConnector.ClearErrorException()
                    End If
                End If
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        UpdateMFG_SubJobs = bSuccess

    End Function

    ''' <summary>
    ''' Saves only the job row and its chassis and run links, with no stock movement, and returns
    ''' True when the row and the commit succeed. The chassis relink and sub-job update inside it do
    ''' not change the result. When the scheduled start moves and bReviseChildJobs is set, it flags
    ''' the job for date recalculation. After committing its own transaction it can refresh the
    ''' job's work centres.
    ''' </summary>
    Public Function UpdateMFG_JobOnly(typMFG_Job As cls_MFG_Job, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False, Optional bReviseChildJobs As Boolean = False, Optional bRecalcDays As Boolean = True) As Boolean

        Dim bSuccess As Boolean = False
        Dim bDoTransaction As Boolean

        Try
            Dim sSQL As String = ""
            Dim dStartDate As Date = System.DateTime.Today
            Dim iNumDays As Integer = 0
            Dim dtsDataset As DataSet
            Dim lMFGJobID As Long = typMFG_Job.ID
            ' A chassis number was typed but no chassis is linked yet. The chassis is created or
            ' found through LinkToChassis before this method's own transaction begins, using
            ' bWithinTxn as given, and its ID is copied onto the job.
            If typMFG_Job._NewChassisNo > " " And typMFG_Job.ChassisID = 0 Then  'Check for new Chassis No Put in
                _sParentJobNumber0 = CStr(typMFG_Job.ParentJobID)
                _sRunReference0 = typMFG_Job.RunReference
                _lProductID = typMFG_Job.ProductID
                bSuccess = LinkToChassis(0, 0, 0, typMFG_Job._NewChassisNo, bWithinTxn, typConnection)
                If bSuccess = False Then Return False
                typMFG_Job.ChassisID = _lChassisID0
            End If

            If bWithinTxn = False Then

                bDoTransaction = typConnection.dbcConnector.BeginTransaction

                If bDoTransaction = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If

            End If

            If bReviseChildJobs = True AndAlso IsDBNull(typMFG_Job.ScheduledStartDate) = False Then 'bReviseChildJobs is set to true if Start Date has been changed

                dStartDate = typMFG_Job.ScheduledStartDate

                ' The stored start date must be read before GetSQL_Update_MFG_Job overwrites it,
                ' or the shift would always come out as zero.
                sSQL = "SELECT ScheduledStartDate FROM MFG_JOB where ID = " & typMFG_Job.ID

                dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

                If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False AndAlso IsDBNull(dtsDataset.Tables(0).Rows(0).Item(0)) = False Then
                    ' If the job row is not found or has no stored start date, iNumDays stays 0
                    ' and the recalculation flag below is not set.
                    dStartDate = CDate(dtsDataset.Tables(0).Rows(0).Item(0))
                    ' Whole days between the new and the stored start. For example, a stored start
                    ' two days after the new one gives -2, and any non-zero value triggers the
                    ' recalculation flag.
                    iNumDays = typMFG_Job.ScheduledStartDate.Subtract(dStartDate).Days

                End If
            End If

            ' update MFG_JOB Table
            sSQL = GetSQL_Update_MFG_Job(typMFG_Job)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSuccess = True Then
                ' Moves the chassis link from the snapshot _PreviousChassisID to the current
                ' ChassisID. True is passed because a transaction is already open at this point,
                ' and the result does not affect bSuccess.
                LinkToChassis(typMFG_Job.ID, typMFG_Job._PreviousChassisID, typMFG_Job.ChassisID, " ", True, typConnection)
            End If

            If bSuccess = True Then
                ' Runs inside the open transaction, passing True, so sub-job chassis changes
                ' commit or roll back together with the job row.
                UpdateMFG_SubJobs(typMFG_Job, typConnection, True)
            End If

            ' Child dates are not changed here. The job is only marked with RequireDateRecalc, and
            ' only when the start actually moved.
            If bReviseChildJobs And iNumDays <> 0 And bSuccess = True Then ' Revise all child job dates
                sSQL = " UPDATE MFG_JOB SET RequireDateRecalc = 1"
                sSQL &= " WHERE  ID = " & typMFG_Job.ID
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                bSuccess = True

            End If

            If bWithinTxn = False Then

                If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction

                If bSuccess = False Then

                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        typConnection.dbcConnector.ClearErrorException()
                    End If
                End If
            End If

            If bRecalcDays = True And bWithinTxn = False And bSuccess = True Then 'Need to ensure recalculated days are committed to database before rescheduling
                ' Skipped when the caller owns the transaction, because the row is not committed
                ' yet. Such callers must refresh work centres themselves after committing. The
                ' lMFGJobID captured at entry is used.
                UpdateMFG_Job_WorkCentres(lMFGJobID, typConnection, False)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        UpdateMFG_JobOnly = bSuccess

    End Function

End Class
