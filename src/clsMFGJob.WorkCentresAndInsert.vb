' Recalculates the work centre and scheduled dates of a manufacturing job and the jobs beneath it,
' looks up the top-level work centre for a BOM or job, and inserts new job records.
' UpdateMFG_Job_WorkCentres first runs two gating queries. It then loads the top job and its
' product type, and walks the jobs ordered by JobNumber, choosing each one's work centre, deriving
' its dates and writing MFG_Job and MFG_JobProcess. InsertMFG_Job with iLevel 0 stores the new
' job's ID, number, run number, run reference and chassis in class fields. Calls with a higher
' iLevel read those fields, so the level-zero insert must run first. Each top-level insert also
' writes ParentJobID and TopMostJobID equal to its own ID, which the recalculation queries match
' on.
Imports CentralHandlerLibrary
Imports DBConnector.clsDBConnector
Imports SystemPublicInterface.SysPubInt_clsUpgradeModule

Imports System.Diagnostics.CodeAnalysis
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Math
Imports System.Windows.Forms.Form
Imports System.Windows.Forms.Application

Imports DBConnector
Imports ManageParameters

Imports CommonLibrary

Imports System.Data.OleDb
Imports AdvancedTextBox

Partial Public Class clsMFGJob : Implements AdvancedTextBox.iGetDetails

    ' Create All Levels of subJobs...

    Public Function UpdateMFG_Job_WorkCentres(ByVal lJobID As Long, ByVal typConnection As clsConnectionVars, Optional bTestIfDateRecalcNeeded As Boolean = True) As Boolean

        ' The function name is never assigned on the first early exit below, so that path returns
        ' the default False whatever the UPDATE returned.
        Dim bResult As Boolean
        Try
            Dim sSQL0 As String = ""
            Dim dtsJobs As DataSet
            Dim dtsJobProc As DataSet
            Dim lParentJobID As Long = 0
            Dim lSubJobID As Long
            Dim lJobProcID As Long = 0
            Dim lPrevJobID As Long
            Dim lProductTypeID As Long = 0
            Dim lNewJobID As Long = 0
            Dim lNewWorkCentreID0 As Long

            Dim lOldWorkCentreID1 As Long = 0
            Dim lNewWorkCentreID1 As Long

            Dim dOffsetDays0 As Decimal
            Dim dOffsetDaysRemaining As Decimal = 0
            Dim lOffsetIsStartDate As Integer
            Dim typSubJob As New cls_MFG_Job
            Dim typParentJob As New cls_MFG_Job
            Dim typTopJob As New cls_MFG_Job
            Dim typFoundJob As New cls_MFG_Job
            Dim typFoundWorkCentre As New cls_MFG_WorkCentre
            Dim bWithDates As Object = False


            ' These status IDs are read through the class field _typConnection rather than the
            ' typConnection argument, and are used only as numbers to compare StatusID against.
            Dim lJobStatusInProductionID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 5, ReturnTypes.NumField1, False)
            Dim lJobStatusCancelledID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", -1, ReturnTypes.NumField1, False)
            Dim lNotJobStatusScheduledID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 3, ReturnTypes.NumField1, False)
            Dim dOffsetDays As Decimal = 0

            Dim typDefaults As New clsDefaultValueVar(_typConnection, "WORK_CENTRE")
            ' Offsets apply only when the WORK_CENTRE default USE_OFFSET_DAYS, passed through Val
            ' and CLng, equals the Yes ID. A non-numeric setting becomes 0 and so turns offsets
            ' off.
            Dim bUseOffsetDays As Boolean = CLng(Val(typDefaults.GetValue("USE_OFFSET_DAYS", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)

            ' Check if any WOrks Centres where chnaged. 
            sSQL0 = "SELECT TOP 1 ID, TopmostJobID FROM MFG_Job "
            ' First gate, run over the whole tree (topmost, direct children and the job itself).
            ' It looks for a job whose status is lNotJobStatusScheduledID, or one already due to
            ' start by today that is not flagged for recalculation. Any match clears
            ' RequireDateRecalc for every job under this topmost ID and stops without
            ' recalculating.
            sSQL0 &= " WHERE (TopMostJobID = " & lJobID
            sSQL0 &= " OR ParentJobID = " & lJobID & " OR ID = " & lJobID & ")"
            sSQL0 &= " AND (StatusID = " & lNotJobStatusScheduledID
            sSQL0 &= " OR (ScheduledStartDate <= '" & Format(Date.Today, "yyyy/MM/dd") & "'"
            sSQL0 &= " AND RequireDateRecalc = 0 ))"
            dtsJobs = _dbcConnector.GetDataSet(sSQL0)
            If _dbcConnector.DatasetIsEmpty(dtsJobs) = TrueFalseErrorType.False Then
                sSQL0 = "UPDATE MFG_Job SET "
                sSQL0 &= " RequireDateRecalc = 0 "
                sSQL0 &= " WHERE TopMostJobID = " & lJobID
                bResult = _dbcConnector.ExecSQL(sSQL0)
                Exit Function
            End If

            ' Second gate: when asked, recalculation goes ahead only if some job in the tree is
            ' flagged RequireDateRecalc = 1 and is neither in production nor cancelled. Otherwise
            ' the function returns False.
            If bTestIfDateRecalcNeeded Then
                bWithDates = False
                sSQL0 = "SELECT TOP 1 ID, TopmostJobID FROM MFG_Job "
                sSQL0 &= " WHERE (TopMostJobID = " & lJobID
                sSQL0 &= " OR ParentJobID = " & lJobID & " OR ID = " & lJobID & ")"
                sSQL0 &= " AND RequireDateRecalc = 1"

                sSQL0 &= " AND StatusID <> " & lJobStatusInProductionID
                sSQL0 &= " AND StatusID <> " & lJobStatusCancelledID
                dtsJobs = _dbcConnector.GetDataSet(sSQL0)
                If _dbcConnector.DatasetIsEmpty(dtsJobs) = TrueFalseErrorType.False Then bWithDates = True
                If bWithDates = False Then
                    ' no need to recalc dates
                    UpdateMFG_Job_WorkCentres = False
                    Exit Function
                End If
            End If

            ' Get Product Type First...
            ' Check if ID is not topmost level. 
            lPrevJobID = 0
            ' dtsJobs still holds the row from the second gate here, so a flagged job supplies its
            ' TopmostJobID. When the second gate was skipped, dtsJobs holds the empty first-gate
            ' result, so lPrevJobID falls back to lJobID.
            If _dbcConnector.DatasetIsEmpty(dtsJobs) = TrueFalseErrorType.False Then lPrevJobID = dtsJobs.Tables(0).Rows(0).Item("TopmostJobId")
            If lPrevJobID = 0 Then lPrevJobID = lJobID

            ' The top job supplies the ProductID, the base scheduled dates for sub-jobs and the
            ' ProductionSequence used for stage offsets.
            typTopJob = GetMFG_Job(lPrevJobID, True, False) 'gets demiension , expected delvery date etc.
            sSQL0 = "SELECT ProductTypeID from Product WHERE ID = " & typTopJob.ProductID
            dtsJobs = _dbcConnector.GetDataSet(sSQL0)
            If _dbcConnector.DatasetIsEmpty(dtsJobs) = TrueFalseErrorType.False Then
                lProductTypeID = dtsJobs.Tables(0).Rows(0).Item("ProductTypeID")
            End If

            ' Get List of Sub Jobs...first then run once for each subJob iteration of BOM.
            sSQL0 = " SELECT JOB.ID, JOB.ParentJobID, JOB.WorkCentreID, RTG.WorkCentreID "
            ' Columns are read by position: 0 job ID, 1 parent ID, 2 the job's own work centre, 3
            ' the routing work centre. The inner join skips jobs whose RoutingID has no
            ' MFG_RoutingDetail row.
            sSQL0 &= " FROM MFG_Job  JOB "
            sSQL0 &= " JOIN MFG_RoutingDetail RTG ON RTG.ID =  JOB.RoutingID  "

            sSQL0 &= " WHERE (TopMostJobID = " & lJobID
            sSQL0 &= " OR ParentJobID = " & lJobID & " OR Job.ID = " & lJobID & ")"
            sSQL0 &= " AND StatusID <> " & lJobStatusInProductionID
            sSQL0 &= " AND StatusID <> " & lJobStatusCancelledID
            sSQL0 &= " AND StatusID <> " & lNotJobStatusScheduledID

            sSQL0 &= " ORDER BY JobNumber "
            dtsJobs = _dbcConnector.GetDataSet(sSQL0)
            If _dbcConnector.DatasetIsEmpty(dtsJobs) = TrueFalseErrorType.False Then
                For Each drwJobs As DataRow In dtsJobs.Tables(0).Rows
                    lSubJobID = drwJobs.Item(0)
                    lParentJobID = drwJobs.Item(1)

                    ' A DBNull in any of these columns throws on conversion to Long. The outer
                    ' Catch then logs it and the remaining jobs are not processed.
                    lNewWorkCentreID0 = drwJobs.Item(2)
                    lNewWorkCentreID1 = drwJobs.Item(3)

                    dOffsetDays0 = 0
                    dOffsetDaysRemaining = 0
                    lOffsetIsStartDate = 0

                    typSubJob = GetMFG_Job(lSubJobID, True, False)
                    typSubJob.UseParentWorkCentre = YesNoType.No

                    ' Only the job being recalculated falls back to its own work centre when its
                    ' routing gives none.
                    If lSubJobID = lJobID AndAlso lNewWorkCentreID1 = 0 Then lNewWorkCentreID1 = lNewWorkCentreID0

                    If typSubJob.ParentJobID > 0 Then
                        ' typParentJob acts as a one-entry cache: consecutive children of the same
                        ' parent reuse it. A top-level job has ParentJobID equal to its own ID, so
                        ' its "parent" is itself.
                        If typParentJob.ID <> typSubJob.ParentJobID Then
                            typParentJob = GetMFG_Job(lParentJobID, True, False)
                        End If
                        ' With no routing work centre, a sub-job inherits the parent's and is
                        ' marked as using the parent's centre.
                        If lNewWorkCentreID1 = 0 Then
                            lNewWorkCentreID1 = typParentJob.WorkCentreID
                            If lNewWorkCentreID1 > 0 Then typSubJob.UseParentWorkCentre = YesNoType.Yes
                        End If
                    End If

                    ' Check default work centre from BOM process...
                    sSQL0 = " SELECT WorkCentreID From MFG_BOMProcess "
                    ' A BOM process row for this product under the parent's BOM overrides routing
                    ' and parent choices. With several rows, the last one read wins.
                    sSQL0 &= " WHERE BOMID = " & typParentJob.BOMID
                    sSQL0 &= " AND ProductID = " & typSubJob.ProductID
                    sSQL0 &= " AND WorkCentreID > 0"
                    dtsJobProc = _dbcConnector.GetDataSet(sSQL0)
                    If _dbcConnector.DatasetIsEmpty(dtsJobProc) = TrueFalseErrorType.False Then
                        For Each drwJobProc As DataRow In dtsJobProc.Tables(0).Rows
                            lNewWorkCentreID1 = drwJobProc.Item(0)
                            typSubJob.UseParentWorkCentre = YesNoType.Yes
                        Next
                    End If

                    ' The parent's job-process row for this product gives the row ID and current
                    ' work centre that may be rewritten at the end of the loop. lJobProcID is
                    ' reset per job, but lOldWorkCentreID1 keeps the previous job's value when no
                    ' row matches.
                    lJobProcID = 0
                    sSQL0 = " SELECT ID, WorkCentreID  From MFG_JOBProcess "
                    sSQL0 &= " WHERE JObID = " & typParentJob.ID
                    sSQL0 &= " AND ProductID = " & typSubJob.ProductID
                    dtsJobProc = _dbcConnector.GetDataSet(sSQL0)
                    If _dbcConnector.DatasetIsEmpty(dtsJobProc) = TrueFalseErrorType.False Then
                        For Each drwJobProc As DataRow In dtsJobProc.Tables(0).Rows
                            lJobProcID = drwJobProc.Item(0)
                            lOldWorkCentreID1 = drwJobProc.Item(1)
                            typSubJob.UseParentWorkCentre = YesNoType.Yes
                        Next
                    End If

                    ' Precedence so far: routing (or own centre for lJobID), then parent, then BOM
                    ' process. The job's stored WorkCentreID is used only when all of these gave
                    ' 0.
                    If lNewWorkCentreID1 = 0 Then
                        ' Check for MFG Job override
                        lNewWorkCentreID1 = typSubJob.WorkCentreID
                    End If

                    'Compare Work Centres
                    If lNewWorkCentreID1 > 0 And lNewWorkCentreID1 <> typFoundWorkCentre.ID Then
                        ' typFoundWorkCentre is reloaded only when the chosen ID changes. With no
                        ' centre chosen, it keeps the previous job's centre, though the offsets
                        ' below are then zeroed.
                        typFoundWorkCentre = clsWorkCentre.GetMFG_WorkCentre(lNewWorkCentreID1, typConnection)
                    End If

                    ' OffsetDays drives the day-based mode. OffsetStages is a count added to
                    ' ProductionSequence in the stage-based mode. OffsetIsStartDate = 1 measures
                    ' from the start date rather than the finish date.
                    dOffsetDays0 = typFoundWorkCentre.OffsetDays
                    dOffsetDaysRemaining = typFoundWorkCentre.OffsetStages
                    lOffsetIsStartDate = typFoundWorkCentre.OffsetIsStartDate

                    ' No offset is applied to a job without a work centre, to the job being
                    ' recalculated, or when offsets are switched off.
                    If lNewWorkCentreID1 = 0 Or lSubJobID = lJobID Or Not bUseOffsetDays Then
                        dOffsetDays0 = 0
                        dOffsetDaysRemaining = 0
                    End If

                    ' Every job other than the top one starts from the top job's dates before any
                    ' offset is applied.
                    If typSubJob.ID <> lPrevJobID And bUseOffsetDays Then
                        ' Create Required Dates
                        typSubJob.ScheduledStartDate = typTopJob.ScheduledStartDate
                        typSubJob.ScheduledFinishDate = typTopJob.ScheduledFinishDate
                        typSubJob.DateRequired = typTopJob.ScheduledFinishDate
                    End If

                    dOffsetDays = dOffsetDays0
                    Dim lHoursOperatingDay As Decimal = typFoundWorkCentre.HoursDay
                    ' A work centre with no positive HoursDay is treated as working 8 hours per
                    ' day.
                    If lHoursOperatingDay <= 0 Then lHoursOperatingDay = 8

                    With typSubJob
                        .WorkCentreID = lNewWorkCentreID1
                        .RequireDateRecalc = YesNoType.No
                        ' Stage-based mode. The job stays flagged for recalculation unless a
                        ' reference job is found. For example, a top job at sequence 40 with 3
                        ' stages looks for a non-cancelled topmost job of the same product type at
                        ' sequence 43.
                        If dOffsetDaysRemaining <> 0 And typSubJob.ID <> lPrevJobID Then
                            ' Find Top Job..in this sub Job.
                            .RequireDateRecalc = YesNoType.Yes
                            If typTopJob.ProductionSequence > 0 Then
                                lNewJobID = 0
                                sSQL0 = " SELECT TOP 1 JOB.ID "
                                sSQL0 &= " From MFG_JOB JOB "
                                sSQL0 &= " JOIN Product PRD on PRD.ID = JOB.ProductID "
                                sSQL0 &= " WHERE JOB.ProductionSequence = " & typTopJob.ProductionSequence + dOffsetDaysRemaining
                                sSQL0 &= " AND JOB.TopmostJobID = JOB.ID "
                                sSQL0 &= " AND PRD.ProductTypeID = " & lProductTypeID
                                ' The cancelled status is fetched again here through the
                                ' typConnection argument rather than reused.
                                sSQL0 &= " AND Job.StatusID <> " & clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", -1, ReturnTypes.NumField1, False)
                                dtsJobProc = _dbcConnector.GetDataSet(sSQL0)
                                If _dbcConnector.DatasetIsEmpty(dtsJobProc) = TrueFalseErrorType.False Then
                                    lNewJobID = dtsJobProc.Tables(0).Rows(0).Item("ID")
                                End If

                                typFoundJob.ID = 0
                                ' When no reference job was found, lNewJobID is 0. The ID and year
                                ' checks reject that result, and a start date still at
                                ' Date.MinValue (year 1).
                                typFoundJob = GetMFG_Job(lNewJobID, True, False)
                                If typFoundJob.ID > 0 And typFoundJob.ScheduledStartDate.Year > 1 Then
                                    ' The sub-job is pinned to a single day: the reference job's
                                    ' start or finish date, depending on OffsetIsStartDate. The
                                    ' recalculation flag is then cleared.
                                    If lOffsetIsStartDate = 1 Then
                                        .ScheduledStartDate = typFoundJob.ScheduledStartDate
                                    Else
                                        .ScheduledStartDate = typFoundJob.ScheduledFinishDate
                                    End If
                                    .ScheduledFinishDate = .ScheduledStartDate
                                    .DateRequired = .ScheduledFinishDate
                                    .RequireDateRecalc = YesNoType.No

                                End If
                            End If
                        ElseIf typSubJob.ID <> lPrevJobID And bUseOffsetDays And .WorkCentreID > 0 Then
                            ' Periods
                            If lOffsetIsStartDate = 1 Then
                                ' Day-based mode: fncAddOperatingDays moves from the start or
                                ' finish date by dOffsetDays at lHoursOperatingDay hours per day.
                                ' Start, finish and required date are then all set to that one
                                ' result.
                                .ScheduledFinishDate = fncAddOperatingDays(.WarehouseID, .WorkCentreID, .ScheduledStartDate, dOffsetDays, lHoursOperatingDay)
                            Else
                                .ScheduledFinishDate = fncAddOperatingDays(.WarehouseID, .WorkCentreID, .ScheduledFinishDate, dOffsetDays, lHoursOperatingDay)
                            End If
                            .ScheduledStartDate = .ScheduledFinishDate
                            .DateRequired = .ScheduledFinishDate
                        End If

                        'Update MFG_JOB
                        sSQL0 = "UPDATE MFG_Job SET "
                        sSQL0 &= " ScheduledStartDate = " & _dbcConnector.Date2SQL(.ScheduledStartDate)
                        sSQL0 &= ", ScheduledFinishDate = " & _dbcConnector.Date2SQL(.ScheduledFinishDate)
                        sSQL0 &= ", DateRequired = " & _dbcConnector.Date2SQL(.DateRequired)

                        sSQL0 &= ", WorkCentreID = " & .WorkCentreID
                        ' YesNoType values are concatenated as their underlying numbers.
                        sSQL0 &= ", UseParentWorkCentre = " & .UseParentWorkCentre
                        sSQL0 &= ", RequireDateRecalc = " & .RequireDateRecalc
                        sSQL0 &= " WHERE ID = " & .ID
                        bResult = _dbcConnector.ExecSQL(sSQL0)

                        'update MFG_JOBProcess
                        sSQL0 = "UPDATE MFG_JobProcess SET "
                        ' All of this job's own process rows with OtherBOMID = 0 take the new
                        ' centre. The parent's process row for this product is rewritten only when
                        ' its stored centre differs.
                        sSQL0 &= " WorkCentreID = " & .WorkCentreID
                        sSQL0 &= " WHERE JobID = " & .ID
                        sSQL0 &= " AND OtherBOMID = 0"
                        bResult = _dbcConnector.ExecSQL(sSQL0)
                        ' bResult ends up holding only the outcome of the last statement executed,
                        ' not of every update in the loop.
                        If lOldWorkCentreID1 <> .WorkCentreID Then
                            sSQL0 = "UPDATE MFG_JobProcess SET "
                            sSQL0 &= " WorkCentreID = " & .WorkCentreID
                            sSQL0 &= " WHERE ID = " & lJobProcID
                            bResult = _dbcConnector.ExecSQL(sSQL0)
                        End If

                    End With
                Next
            End If

        Catch ex As Exception
            ' Errors are reported through the handler. The function then returns whatever bResult
            ' held at that point.
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Returns the work centre of the BOM's top-level process, or 0 if none. When a job ID is
    ''' given, that job's own top-level process row, if it has a work centre, overrides the BOM
    ''' value. Because JPR.JobID must equal lJOBID, the ParentJobID alternative cannot widen the
    ''' match.
    ''' </summary>
    Public Function GetJobWorkCentreID(lBOMID As Long, Optional lJOBID As Long = 0) As Long
        ' if JOB ID Zero then use BOMID top level process WorkCentre
        GetJobWorkCentreID = 0
        Dim sSQL0 As String = ""
        Try
            sSQL0 = "SELECT WorkCentreID from MFG_BOMProcess "
            sSQL0 &= " WHERE BOMID = " & lBOMID & " AND TopLevel = 1 "
            sSQL0 &= " AND WorkCentreID > 0 "

            Dim dtsBOM As DataSet = _dbcConnector.GetDataSet(sSQL0)
            If _dbcConnector.DatasetIsEmpty(dtsBOM) = TrueFalseErrorType.False Then
                ' With several top-level rows, the first row returned is used.
                GetJobWorkCentreID = dtsBOM.Tables(0).Rows(0).Item(0)
            End If

            If lJOBID > 0 Then
                sSQL0 = "SELECT JPR.WorkCentreID from MFG_JobProcess JPR "
                sSQL0 &= "LEFT JOIN MFG_Job JOB ON JOB.ID = JPR.JOBID "

                sSQL0 &= " WHERE JPR.JobID = " & lJOBID & " AND JPR.TopLevel = 1 "
                sSQL0 &= " AND JPR.WorkCentreID > 0 "

                sSQL0 &= " AND (JPR.Jobid = " & lJOBID & " OR JOB.ParentJobID = " & lJOBID & ")"

                dtsBOM = _dbcConnector.GetDataSet(sSQL0)
                If _dbcConnector.DatasetIsEmpty(dtsBOM) = TrueFalseErrorType.False Then
                    GetJobWorkCentreID = dtsBOM.Tables(0).Rows(0).Item("WorkCentreID")
                End If
            End If


        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as the instance overload, but it runs through the supplied connection and
    ''' handler, so it can be called without a clsMFGJob instance.
    ''' </summary>
    Public Shared Function GetJobWorkCentreID(typConnection As clsConnectionVars, lBOMID As Long, Optional lJOBID As Long = 0) As Long
        ' if JOB ID Zero then use BOMID top level process WorkCentre
        GetJobWorkCentreID = 0
        Dim sSQL0 As String = ""
        Try
            sSQL0 = "SELECT WorkCentreID from MFG_BOMProcess "
            sSQL0 &= " WHERE BOMID = " & lBOMID & " AND TopLevel = 1 "
            sSQL0 &= " AND WorkCentreID > 0 "

            Dim dtsBOM As DataSet = typConnection.dbcConnector.GetDataSet(sSQL0)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsBOM) = TrueFalseErrorType.False Then
                GetJobWorkCentreID = dtsBOM.Tables(0).Rows(0).Item(0)
            End If

            If lJOBID > 0 Then
                sSQL0 = "SELECT JPR.WorkCentreID from MFG_JobProcess JPR "
                sSQL0 &= "LEFT JOIN MFG_Job JOB ON JOB.ID = JPR.JOBID "

                sSQL0 &= " WHERE JPR.JobID = " & lJOBID & " AND JPR.TopLevel = 1 "
                sSQL0 &= " AND JPR.WorkCentreID > 0 "

                sSQL0 &= " AND (JPR.Jobid = " & lJOBID & " OR JOB.ParentJobID = " & lJOBID & ")"

                dtsBOM = typConnection.dbcConnector.GetDataSet(sSQL0)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsBOM) = TrueFalseErrorType.False Then
                    GetJobWorkCentreID = dtsBOM.Tables(0).Rows(0).Item("WorkCentreID")
                End If
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Recursively visits typJob's _SubJobs tree depth first.
    ''' </summary>
    Private Sub PrintJobName(typJob As cls_MFG_Job)
        With typJob
            For lCount As Integer = 0 To ._SubJobs.Count - 1
                If typJob._SubJobs.Count > 0 Then
                    PrintJobName(._SubJobs.Item(lCount))
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Inserts one job and, for a level-zero job with _CreateSubJob set, its sub-jobs. When
    ''' bWithinTxn is False, the method opens, commits or rolls back its own transaction on
    ''' typConnection. When it is True, the caller owns the transaction. Returns True only if every
    ''' step succeeded.
    ''' </summary>
    Public Function InsertMFG_Job(typMFG_Job As cls_MFG_Job,
                                  bAllowNegativeStock As Boolean,
                                  typConnection As clsConnectionVars,
                                  Optional bWithinTxn As Boolean = False,
                                  Optional dtsVarAllocate As DataSet = Nothing,
                                  Optional dtvParts As DataView = Nothing,
                                  Optional dtvCompleteJob As DataView = Nothing,
                                  Optional bIsComplete As Boolean = False,
                                  Optional iLevel As Integer = 0,
                                  Optional bUpdateCommittedStock As Boolean = True) As Boolean

        Dim bResult As Boolean = False
        Dim bTxnOpen As Boolean = False
        Try
            Dim sSQL0 As String = ""
            Dim dtsJob As DataSet

            Dim lStatusID As Long = typMFG_Job.StatusID
            ' Both lines fetch the same status ID. Only lJobStatusCompleted is read later, to skip
            ' matching replacements for completed jobs.
            Dim lStatusCompletedID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 6, ReturnTypes.NumField1, False)
            Dim lJobStatusCompleted As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 6, ReturnTypes.NumField1, False)

            Dim typDefaults As New clsDefaultValueVar(typConnection, "MFG_JOB")


            'Begin a transaction here - maybe our last CHANCE!

            If bWithinTxn = False Then
                bResult = typConnection.dbcConnector.BeginTransaction()
                If Not bResult Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' If the transaction cannot be started, the error is reported and the function
                    ' exits returning False.
                    Exit Function
                End If
                bTxnOpen = bResult
            End If

            Try
                ' When RUN_NO_BY_PRODUCT is Yes, a level-zero job takes its run number from the
                ' GetSQL_LargestRunNo query. Deeper levels reuse _lRunNumber0 saved by the
                ' level-zero insert. Any error here is swallowed and the run number stays as
                ' supplied.
                If CLng(Val(typDefaults.GetValue("RUN_NO_BY_PRODUCT", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
                    If iLevel <= 0 Then
                        sSQL0 = GetSQL_LargestRunNo(typMFG_Job.ProductID, typMFG_Job.RunNumber)
                        dtsJob = typConnection.dbcConnector.GetDataSet(sSQL0)
                        If typConnection.dbcConnector.DatasetIsEmpty(dtsJob) = TrueFalseErrorType.False Then
                            typMFG_Job.RunNumber = dtsJob.Tables(0).Rows(0).Item("RunNumber").ToString
                        End If
                    Else
                        typMFG_Job.RunNumber = _lRunNumber0
                    End If
                End If
            Catch ex As Exception
            End Try

            ' GET JOB NUMBER

            Dim sJobNumber = ""
            Try
                If iLevel <= 0 Then
                    sJobNumber = typMFG_Job.JobNumber
                    ' String comparison against a space treats an empty or space-only number as
                    ' missing. A number already in MFG_Job is also replaced, by setting it to a
                    ' space so the next test fires.
                    If sJobNumber > " " Then
                        sSQL0 = "SELECT JobNumber FROM MFG_Job WHERE JobNumber = '" & Replace(sJobNumber, "'", "''") & "'"
                        dtsJob = typConnection.dbcConnector.GetDataSet(sSQL0)
                        If typConnection.dbcConnector.DatasetIsEmpty(dtsJob) = TrueFalseErrorType.False Then
                            sJobNumber = " "
                        End If
                    End If
                    If sJobNumber <= " " Then
                        ' The common number is generated and committed on a cloned connection in
                        ' its own transaction. It is therefore consumed even if this job's insert
                        ' is later rolled back.
                        Dim typConnect As clsConnectionVars = clsCommonFunctions.CloneConnection(typConnection)
                        Try
                            typConnect.dbcConnector.BeginTransaction()
                            sJobNumber = clsCommonNumber.GenerateCommonNumber(typConnect)
                            typConnect.dbcConnector.CommitTransaction()
                        Catch exNum As Exception
                            typConnect.dbcConnector.RollbackTransaction()
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exNum, MsgBoxStyle.Critical)
                        Finally
                            typConnect.Dispose()
                        End Try
                    End If

                Else
                    ' Sub-level numbers start from the parent number plus the level: parent "J100"
                    ' at level 2 gives "J100-2". GenerateNumber returns SQL whose first column, if
                    ' any row comes back, replaces that value. Errors in this block are swallowed,
                    ' leaving sJobNumber as far as it got.
                    sJobNumber = _sParentJobNumber0 & "-" & Format(iLevel, "#0")
                    sSQL0 = clsCommonFunctions.GenerateNumber(typConnection, "MFG_JOB_SUB", sJobNumber, "", False, "", 0, False)
                    dtsJob = typConnection.dbcConnector.GetDataSet(sSQL0)
                    If typConnection.dbcConnector.DatasetIsEmpty(dtsJob) = TrueFalseErrorType.False Then sJobNumber = dtsJob.Tables(0).Rows(0).Item(0).ToString
                End If
            Catch ex As Exception
            End Try

            ' LINK JOB TO CHASSIS --------------------

            Dim bChassisLinked As Boolean = True
            Try
                ' Only a level-zero job with a new chassis number links a chassis here. The parent
                ' number, run reference and product ID are stored in fields before the call, and
                ' the chassis ID comes back through _lChassisID0. A failed link leaves
                ' bChassisLinked False, which blocks the insert below.
                If iLevel <= 0 And typMFG_Job._NewChassisNo > " " Then
                    _sParentJobNumber0 = typMFG_Job.JobNumber
                    _sRunReference0 = typMFG_Job.RunReference
                    _lProductID = typMFG_Job.ProductID
                    bChassisLinked = LinkToChassis(0, 0, 0, typMFG_Job._NewChassisNo, True, typConnection)
                    typMFG_Job.ChassisID = _lChassisID0
                End If
            Catch ex As Exception

            End Try

            ' INSERT JOB RECORD -----------------------
            typMFG_Job.JobNumber = sJobNumber
            sSQL0 = GetSQL_Insert_MFG_Job(typMFG_Job)
            bResult = bChassisLinked AndAlso typConnection.dbcConnector.ExecTransaction(sSQL0)

            ' A successful insert with a NULL identity is logged and treated as a failure, so the
            ' transaction is rolled back below.
            If bResult And IsDBNull(typConnection.dbcConnector.Identity) Then
                typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, "***sql Insert MFG Job OK, but NULL ID returned***")
                bResult = False
            End If

            If bResult Then
                typMFG_Job.ID = typConnection.dbcConnector.Identity
                ' These fields carry the level-zero job's identity into later calls for its
                ' sub-jobs. ParentJobID and TopMostJobID point at the job itself, both in the
                ' object and in the row, which the recalculation queries rely on.
                If iLevel <= 0 Then
                    _lParentJobID0 = typMFG_Job.ID
                    _sParentJobNumber0 = typMFG_Job.JobNumber
                    _lRunNumber0 = typMFG_Job.RunNumber
                    _sRunReference0 = typMFG_Job.RunReference
                    _lChassisID0 = typMFG_Job.ChassisID
                    _dStartDate0 = typMFG_Job.ScheduledStartDate
                    _dEndDate0 = typMFG_Job.ScheduledStartDate
                    _bCreateAllLevels = typMFG_Job._CreateAllLevels
                    typMFG_Job.ParentJobID = typMFG_Job.ID
                    typMFG_Job.TopMostJobID = typMFG_Job.ID

                    sSQL0 = "UPDATE MFG_JOB set ParentJobID = ID, TopMostJobID = ID WHERE ID = " & typMFG_Job.ID
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL0)

                    ' The chassis link is made again with the real job ID, the previous chassis ID
                    ' and the chassis assigned above.
                    If bResult Then bResult = LinkToChassis(typMFG_Job.ID, typMFG_Job._PreviousChassisID, typMFG_Job.ChassisID, " ", True, typConnection)
                End If
            End If

            If bResult Then bResult = SaveJobData(typMFG_Job, bAllowNegativeStock, dtsVarAllocate, dtvParts, dtvCompleteJob, bIsComplete, bUpdateCommittedStock)


            ' Sub-jobs are created only from level 0, passing the same transaction flag and data
            ' so they share this outcome.
            If bResult And typMFG_Job._CreateSubJob And iLevel = 0 Then bResult = CreateSubJobs(typMFG_Job, bAllowNegativeStock, typConnection, bWithinTxn, dtsVarAllocate, dtvParts, dtvCompleteJob, bIsComplete, iLevel, bUpdateCommittedStock)

            If bWithinTxn = False Then
                If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
                ' The rollback runs on any failure, including a failed commit. The error is shown
                ' only when the connector holds an exception.
                If bResult = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If Not typConnection.dbcConnector.GetErrorException Is Nothing Then 'Only false if we rollbacked a transaction through ExecTransaction
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
                bTxnOpen = False
            End If

            ' MatchReplacements runs after any own transaction has ended, only for successful
            ' level-zero jobs that are not completed, and uses the stored parent ID.
            If bResult And iLevel <= 0 And Not typMFG_Job.StatusID = lJobStatusCompleted Then
                MatchReplacements(_lParentJobID0, bWithinTxn)
            End If

        Catch ex As Exception
            ' Only a transaction this method opened and has not yet closed is rolled back here.
            If bTxnOpen Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

End Class
