' Adds to clsMFGJob the work of gathering the set of manufacturing jobs that belong together, and
' of flagging or completing that set in the MFG_Job tables. Job sets are built by SQL over
' MFG_Job, either through the TopMostJobID and ParentJobID hierarchy or through work-centre
' grouping on a shared chassis or run reference. The two completion paths combine both kinds of
' set: the request path writes a RequestCompletion flag to every gathered ID in one statement,
' while full completion visits each job, builds its parts lists and saves it as completed. The
' instance's _typConnection, _dbcConnector and _chlHandler are shared by every instance method;
' the shared method and the auto-complete routine use the connection passed in. Status IDs are
' looked up on each call through clsParamVar.GetID rather than cached.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports ICS_Enums
Imports ICSSecurity
Imports ManageParameters
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Forms

Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails

#Region "Global Variables"
#End Region

    ''' <summary>
    ''' Returns a comma-and-space separated string of IDs, in ID order, for the job itself plus
    ''' every job whose TopMostJobID or ParentJobID equals lJobID. For example, job 10 with children
    ''' 11 and 12 gives "10, 11, 12". Grandchildren are included only when lJobID is their top-most
    ''' job. The result is an empty string when nothing matches or an error occurs.
    ''' </summary>
    Public Shared Function GetListOfAllChildJobs(ByVal typConnection As clsConnectionVars, _
                                                    ByVal lJobID As Long, _
                                                    ByVal bIncludeInProgress As Boolean, _
                                                    ByVal bIncludeComplete As Boolean) As String
        '----------------------------------------------------------------------
        ' Purpose:      Get a List of all Jobs For this Job And Children

        '----------------------------------------------------------------------
        Dim strList As String = ""

        ' These status IDs are only used as StatusID values to exclude in the WHERE clause below.
        Dim lCompletedID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", 5)
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", -1)
        Dim lInProgressID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", 3)

        Try
            Dim dstJobs As New DataSet
            Dim strSQL As String = ""

            strSQL = ""
            strSQL += "SELECT "
            strSQL += " ID "
            strSQL += " from MFG_Job "
            strSQL += " WHERE (TopMostJobID = " & lJobID
            strSQL += " Or ParentJobID = " & lJobID
            strSQL += " Or ID = " & lJobID & ")" & vbNewLine

            ' The status filters apply to the starting job as well, so it can drop out of its own
            ' list.
            If bIncludeInProgress = False Then
                strSQL += " AND StatusID <> " & lInProgressID
            End If

            ' Excluding complete also removes cancelled jobs.
            If bIncludeComplete = False Then
                strSQL += " AND StatusID <> " & lCompletedID
                strSQL += " AND StatusID <> " & lCancelledID
            End If

            strSQL += " Order by ID"
            dstJobs = typConnection.dbcConnector.GetDataSet(strSQL)
            ' A dataset error is reported, and the list stays empty because the loop below runs
            ' only when the result is False.
            If typConnection.dbcConnector.DatasetIsEmpty(dstJobs) = TrueFalseErrorType.Error Then _
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            If typConnection.dbcConnector.DatasetIsEmpty(dstJobs) = TrueFalseErrorType.False Then
                For Each drJobs As DataRow In dstJobs.Tables(0).Rows
                    ' The separator goes in only before the second and later IDs, so there is no
                    ' leading or trailing comma.
                    If strList <> "" Then strList += ", "
                    strList &= drJobs("ID")
                Next
            End If

        Catch ex As Exception
            ' After an exception, the caller gets whatever part of the list was built before the
            ' failure.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strList

    End Function
    ''' <summary>
    ''' Returns one table named "Table" with JobID, JobNumber and SequenceNo, listing the
    ''' descendants of lJobID in the order they are met. The method makes a single pass over all
    ''' jobs that share the starting job's top-most job, ordered by JobNumber then ID. A row is
    ''' accepted only when its ParentJobID is already in htbIDs, so a child is found only if its
    ''' parent was accepted earlier in that order. SequenceNo is 0 for the starting job and goes up
    ''' by one for each accepted job.
    ''' </summary>
    Public Function GetAllChildJobs(ByVal lJobID As Long, ByVal bIncludeParent As Boolean, ByVal bIncludeComplete As Boolean) As DataSet
        '----------------------------------------------------------------------
        ' Purpose:      Get the all Child jobs ordered by Sequence No

        '----------------------------------------------------------------------
        Dim dstResult As New DataSet
        ' The column order matches GetAllRelatedJobs' table, and callers read column 0 as the job
        ' ID.
        Dim tblResult As New DataTable("Table")
        Dim tblRow As DataRow

        tblResult.Columns.Add(New DataColumn("JobID", GetType(Int64)))
        tblResult.Columns.Add(New DataColumn("JobNumber", GetType(String)))
        tblResult.Columns.Add(New DataColumn("SequenceNo", GetType(Integer)))

        dstResult.Tables.Add(tblResult)

        Try
            Dim lCompletedID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 5)
            Dim lCancelledID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", -1)
            Dim lInProgressID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 3)

            Dim lStatusID As Long = 0
            Dim lTopMostJobID As Long
            Dim lParentJobID As Long = 0
            Dim strJobNumber As String = ""
            Dim strChildJobNumber As String = ""
            Dim strSQL As String = ""

            Dim bOK As Boolean = True

            ' --------------------------------------------------------------------------------
            ' Create a collection of ID's found for each level of the hierarchy.
            ' Start at Level 0 for this job.
            ' Skip Completed Jobs (Child Jobs will also be considered as Complete).
            ' --------------------------------------------------------------------------------
            Dim htbIDs As New Hashtable
            ' lThisJobID keeps the starting ID, because lJobID is reused for each row inside the
            ' loop.
            Dim lThisJobID As Long
            Dim liLevel As Integer = 0
            lThisJobID = lJobID
            Dim iThisSequenceNo As Integer = -1

            Dim drThis As New cls_MFG_Job
            drThis = GetMFG_Job(lJobID, True, True)

            strJobNumber = drThis.JobNumber
            lTopMostJobID = drThis.TopMostJobID
            ' When no top-most job is set, the job is treated as its own top so that the query
            ' still finds the jobs under it.
            If lTopMostJobID <= 0 Then lTopMostJobID = lThisJobID

            iThisSequenceNo = 0
            ' Seeding the starting job at sequence 0 lets its direct children match in the loop.
            ' It also makes the loop skip the starting job's own row, which is why that row is
            ' added separately just below.
            htbIDs.Add(lJobID, iThisSequenceNo)

            If bIncludeParent = True Then
                tblRow = dstResult.Tables(0).NewRow
                tblRow("JobID") = lThisJobID
                tblRow("JobNumber") = strJobNumber
                tblRow("SequenceNo") = iThisSequenceNo
                dstResult.Tables(0).Rows.Add(tblRow)
            End If

            strSQL = "SELECT ID, StatusID, JobNumber, ParentJobID from MFG_Job "
            strSQL += " WHERE TopMostJobID = " & lTopMostJobID
            ' Only jobs whose JobNumber sorts at or after the starting job's number are read. A
            ' child is therefore missed if its number sorts earlier under the database's string
            ' ordering. Quotes are doubled so the number stays inside the SQL literal.
            strSQL += " AND JobNumber >= '" & Replace(strJobNumber, "'", "''") & "'"

            ' Leaving completed and cancelled jobs out of the query also drops their descendants,
            ' because those descendants never find their parent in htbIDs.
            If bIncludeComplete = False Then
                strSQL += " AND StatusID <> " & lCompletedID
                strSQL += " AND StatusID <> " & lCancelledID
            End If

            ' The order matters: ordering by JobNumber is what puts parents before children for
            ' the parent check below.
            strSQL += " Order by JobNumber, ID "
            Dim dstAllJobs As DataSet = _dbcConnector.GetDataSet(strSQL)

            Dim i As Integer = -1

            If _dbcConnector.DatasetIsEmpty(dstAllJobs) = TrueFalseErrorType.False Then
                For Each drAllJobs As DataRow In dstAllJobs.Tables(0).Rows
                    i += 1
                    ' i follows the For Each row, and the columns are read by position in the
                    ' SELECT order: ID, StatusID, JobNumber, ParentJobID.
                    lJobID = CType(dstAllJobs.Tables(0).Rows(i)(0), Long)        ' ID
                    lStatusID = CType(dstAllJobs.Tables(0).Rows(i)(1), Long)     ' StatusID
                    strChildJobNumber = CType(dstAllJobs.Tables(0).Rows(i)(2), String)   ' JobNumber
                    lParentJobID = CType(dstAllJobs.Tables(0).Rows(i)(3), Long)  ' ParentJobID

                    ' Worked example: starting at ID 10, the rows 10, 11 (parent 10), 12 (parent
                    ' 11) and 13 (parent 10) give 11 seq 1, 12 seq 2 and 13 seq 3. Row 10 is
                    ' skipped because it is already a key.
                    If htbIDs.ContainsKey(lParentJobID) = True AndAlso htbIDs.ContainsKey(lJobID) = False Then
                        ' The sequence number is given out and the ID recorded even when the row
                        ' is not output below, so children of a filtered row can still match.
                        iThisSequenceNo += 1
                        htbIDs.Add(lJobID, iThisSequenceNo)

                        bOK = True
                        If bIncludeParent = False And lJobID = lThisJobID Then bOK = False
                        ' The status is checked again here in code, as well as in the SQL filter.
                        If bIncludeComplete = False And lStatusID = lCompletedID Then bOK = False
                        If bIncludeComplete = False And lStatusID = lCancelledID Then bOK = False
                        If bOK = True Then
                            tblRow = dstResult.Tables(0).NewRow
                            tblRow("JobID") = lJobID
                            tblRow("JobNumber") = strChildJobNumber
                            tblRow("SequenceNo") = iThisSequenceNo
                            dstResult.Tables(0).Rows.Add(tblRow)
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            ' On an exception, the table returns the rows added so far.
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dstResult

    End Function
    ''' <summary>
    ''' Returns the not-completed jobs in the same work centre that are grouped with lJobID. The
    ''' grouping mode comes from the Param row that the work centre's GroupJobComplete points to.
    ''' Its NumField1 selects 1 for this job only, 2 for the same ChassisID, or 3 for the same
    ''' RunReference. On success the result holds only the JobID and JobNumber columns.
    ''' </summary>
    Public Function GetAllRelatedJobs(ByVal lJobID As Long, ByVal bGetRelatedJobs As Boolean) As DataSet
        '----------------------------------------------------------------------
        ' Purpose:      Get all related jobs for this Job

        '----------------------------------------------------------------------
        Dim dstResult As New DataSet
        Dim tblResult As New DataTable("Table")

        tblResult.Columns.Add(New DataColumn("JobID", GetType(Int64)))
        tblResult.Columns.Add(New DataColumn("JobNumber", GetType(String)))
        tblResult.Columns.Add(New DataColumn("SequenceNo", GetType(Integer)))

        dstResult.Tables.Add(tblResult)

        Try
            Dim drMFG_Job As New cls_MFG_Job
            Dim tblMFG_WorkCentre As New cls_MFG_WorkCentre

            Dim lCompletedID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 5)

            Dim strSQL As String = ""
            ' The default mode 1 limits the result to the given job.
            Dim iJobIDCount As Integer = 1

            ' Find MFG_Job Record for this ID
            drMFG_Job = GetMFG_Job(lJobID, False, True)

            'Get WorkcentreID from MFG_Job record
            tblMFG_WorkCentre = clsWorkCentre.GetMFG_WorkCentre(drMFG_Job.WorkCentreID, _typConnection)

            ' A GroupJobComplete of zero or less leaves the mode at 1, and no Param lookup is
            ' made.
            If tblMFG_WorkCentre.GroupJobComplete > 0 Then
                strSQL = "Select NumField1 from Param "
                strSQL += " WHERE ID = " & tblMFG_WorkCentre.GroupJobComplete
                strSQL += " AND Param = 'MFG_JOB_GROUP_COMPLETE'"
                Dim dstJobCnt As DataSet = _dbcConnector.GetDataSet(strSQL)
                If _dbcConnector.DatasetIsEmpty(dstJobCnt) = TrueFalseErrorType.False Then
                    ' NumField1 from the first matching row is converted implicitly to Integer.
                    iJobIDCount = dstJobCnt.Tables(0).Rows(0)(0)
                End If
            End If

            ' Grouping by chassis needs a ChassisID above zero, and grouping by run reference
            ' needs a RunReference that compares above " ". Otherwise the mode becomes 0 and then
            ' falls back to 1.
            If iJobIDCount = 2 And drMFG_Job.ChassisID <= 0 Then iJobIDCount = 0
            If iJobIDCount = 3 And drMFG_Job.RunReference <= " " Then iJobIDCount = 0
            If iJobIDCount <= 0 Then iJobIDCount = 1
            ' When bGetRelatedJobs is False, the result is always this single job, whatever the
            ' work centre setting.
            If bGetRelatedJobs = False Then iJobIDCount = 1

            ' get all MFG_Job Records for Work Centre that are not Completed
            strSQL = "SELECT ID as JobID, JobNumber from MFG_Job "
            ' Every mode is limited to the job's own work centre and leaves out completed jobs. In
            ' mode 1 this means a completed job returns an empty table.
            strSQL += " WHERE WorkCentreID = " & drMFG_Job.WorkCentreID
            strSQL += " AND StatusID <> " & lCompletedID
            ' Only modes 1, 2 and 3 add a filter. A NumField1 above 3 adds none, so every
            ' not-completed job of the work centre is returned.
            If iJobIDCount = 1 Then strSQL += " AND ID = " & lJobID
            If iJobIDCount = 2 Then strSQL += " AND ChassisID = " & drMFG_Job.ChassisID
            If iJobIDCount = 3 Then strSQL += " AND RunReference = '" & Replace(drMFG_Job.RunReference, "'", "''") & "'"
            strSQL += " Order by JobNumber, ID "
            ' This replaces the three-column table built above. An exception thrown before this
            ' point returns that empty table instead.
            dstResult = _dbcConnector.GetDataSet(strSQL)

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dstResult

    End Function
    ''' <summary>
    ''' Reapplies a wastage percentage to the quantities of one product in job processes and job
    ''' operations. The rows must belong to jobs that are not completed, cancelled or in progress
    ''' and whose ScheduledStartDate is after the server's current time. The old percentage is
    ''' divided out first and the new one multiplied in, so 110 with 10% applied becomes 100, and
    ''' with a new 5% becomes 105 with WastagePercentApplied set to 5.
    ''' </summary>
    Public Function ReCalculateJobQuantityWastage(ByVal lProductID As Long, _
                                                    ByVal decNewPercent As Decimal) As Boolean
        Try
            Dim strSQL As String = ""

            Dim lCompletedID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 5)
            Dim lCancelledID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", -1)
            Dim lInProgressID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 3)
            ' This is the status list used by NOT IN in all four statements.
            Dim strStatusIDs As String = lCompletedID & ", " & lCancelledID & ", " & lInProgressID

            ' Stripping the old percentage must run before the new one is applied. If the order
            ' were reversed, the new percentage would compound on top of the old. A row with 0
            ' applied is divided by 1 and stays unchanged.
            strSQL = "UPDATE MFG_JobProcess set Quantity = Quantity / (1+ (WastagePercentApplied * .01)) "
            strSQL += ", SOHQuantity = SOHQuantity / (1+ (WastagePercentApplied  * .01)) "
            strSQL += ", WastagePercentApplied = 0 "
            strSQL += " WHERE EXISTS(Select JOB.ID from MFG_Job JOB WHERE JOB.ID = JobID AND JOB.StatusID NOT IN (" & strStatusIDs & ") AND ScheduledStartDate > GETDATE() )"
            ' Process rows are changed only when a parent process row exists whose
            ' DebitAssemblyOnly is not 1, so rows without a matching parent are left alone.
            strSQL += "   AND EXISTS(Select PPRC.ID from MFG_JobProcess PPRC WHERE PPRC.ID = MFG_JobProcess.ParentID AND PPRC.DebitAssemblyOnly <> 1)"
            strSQL += "   AND MFG_JobProcess.ProductID = " & lProductID
            ' Returns False when ExecSQL reports failure. An exception is passed to the
            ' handler and the function also ends with False.
            If _dbcConnector.ExecSQL(strSQL) = False Then Return False

            ' Operation rows have no SOHQuantity and no parent condition, but they follow the same
            ' strip-then-apply order.
            strSQL = "UPDATE MFG_JobOperation set Quantity = Quantity / (1+ (WastagePercentApplied * .01)) "
            strSQL += ", WastagePercentApplied = 0 "
            strSQL += " WHERE EXISTS(Select JOB.ID from MFG_Job JOB WHERE JOB.ID = JobID AND JOB.StatusID NOT IN (" & strStatusIDs & ") AND ScheduledStartDate > GETDATE() )"
            strSQL += "   AND MFG_JobOperation.ProductID = " & lProductID
            If _dbcConnector.ExecSQL(strSQL) = False Then Return False

            ' InvariantCulture writes the percent with a '.' decimal point, so a value like 2.5
            ' keeps valid SQL under a comma-decimal culture.
            strSQL = "  UPDATE MFG_JobProcess set Quantity = Quantity * (1+ (" & decNewPercent.ToString(System.Globalization.CultureInfo.InvariantCulture) & " * .01)) "
            strSQL += ", SOHQuantity = SOHQuantity * (1+ (" & decNewPercent.ToString(System.Globalization.CultureInfo.InvariantCulture) & " * .01)) "
            strSQL += ", WastagePercentApplied = " & decNewPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += " WHERE EXISTS(Select JOB.ID from MFG_Job JOB WHERE JOB.ID = JobID AND JOB.StatusID NOT IN (" & strStatusIDs & ") AND ScheduledStartDate > GETDATE() )"
            strSQL += "   AND EXISTS(Select PPRC.ID from MFG_JobProcess PPRC WHERE PPRC.ID = MFG_JobProcess.ParentID AND PPRC.DebitAssemblyOnly <> 1)"
            strSQL += "   AND MFG_JobProcess.ProductID = " & lProductID
            ' Each statement runs on its own through ExecSQL. A False from a later step returns
            ' False after the earlier steps have already run.
            If _dbcConnector.ExecSQL(strSQL) = False Then Return False

            strSQL = "UPDATE MFG_JobOperation set Quantity = Quantity * (1+ (" & decNewPercent.ToString(System.Globalization.CultureInfo.InvariantCulture) & " * .01)) "
            strSQL += ", WastagePercentApplied = " & decNewPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += " WHERE EXISTS(Select JOB.ID from MFG_Job JOB WHERE JOB.ID = JobID AND JOB.StatusID NOT IN (" & strStatusIDs & ") AND ScheduledStartDate > GETDATE() )"
            strSQL += "   AND MFG_JobOperation.ProductID = " & lProductID
            If _dbcConnector.ExecSQL(strSQL) = False Then Return False

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        ' True is returned only when all four updates have reported success.
        Return True

    End Function
    ''' <summary>
    ''' Flags RequestCompletion for every job whose ScheduledFinishDate has passed and that is not
    ''' completed or already flagged, in work centres marked IsAutoComplete. The requester is the
    ''' handler's current UserID. Neither a False from ExecSQL nor an exception reaches the caller.
    ''' </summary>
    Public Sub MFGJobAutoCompleteJobs(ByVal typConnection As clsConnectionVars)
        Dim strSQL As String = ""
        Dim lCompletedID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", 5)

        Try
            strSQL = "UPDATE MFG_Job SET "
            strSQL += "RequestCompletion = 1 "
            strSQL += ", RequestCompletionUserID = " & typConnection.chlHandler.UserID
            strSQL += ", RequestCompletionDate = GetDate() "
            ' The cut-off is the client's local clock, written in a fixed invariant format. The
            ' request date that gets stored is the server's GetDate().
            strSQL += " WHERE ScheduledFinishDate <= '" & Date.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            strSQL += " AND StatusID <> " & lCompletedID
            strSQL += " AND RequestCompletion <> 1"
            strSQL += " AND EXISTS(SELECT WC.ID FROM MFG_WorkCentre WC WHERE WC.IsAutoComplete = 1 AND WC.ID = WorkCentreID) "

            typConnection.dbcConnector.ExecSQL(strSQL)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sets RequestCompletion on a job and, as chosen, on its children and its work-centre related
    ''' jobs, all in one UPDATE. When bUnDo is True it clears the flag instead. It returns "" on
    ''' success or the exception message. Set bWithinTxn to True when the caller already holds a
    ''' transaction, so this method neither begins nor commits one.
    ''' </summary>
    Public Function MFGJobCompleteRequest(ByVal lJobID As Long, _
                                      ByVal lUserID As Long, _
                                      Optional ByVal bAndChildJobs As Boolean = True, _
                                      Optional ByVal bGetRelatedJobs As Boolean = False, _
                                      Optional ByVal bUnDo As Boolean = False, _
                                      Optional ByVal bWithinTxn As Boolean = False _
                                     ) As String
        MFGJobCompleteRequest = ""

        Try
            Dim strSQL As String = ""
            Dim dstChild As DataSet
            Dim strChildJobIDs As String = ""
            Dim lRelatedJobID As Long = 0
            Dim htbChildJobs As New Hashtable

            Dim lCompletedID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 5)

            ' Starting with lJobID keeps the IN list from ever being empty. The child set also
            ' contains the job itself, but a repeated ID in IN does no harm.
            strChildJobIDs = lJobID

            ' Children are taken from GetAllChildJobs with the parent included and completed jobs
            ' left out. When related jobs are requested, children are collected per related job in
            ' the block below instead.
            If bAndChildJobs = True And bGetRelatedJobs = False Then
                dstChild = GetAllChildJobs(lJobID, True, False)

                For Each drChild As DataRow In dstChild.Tables(0).Rows
                    ' The list already holds lJobID, so this comparison is always true and each
                    ' later ID gets a separator.
                    If strChildJobIDs > " " Then strChildJobIDs += ", "
                    strChildJobIDs &= drChild(0)
                Next
            End If

            If bGetRelatedJobs = True Then
                Dim dstRelatedJobs As DataSet
                dstRelatedJobs = GetAllRelatedJobs(lJobID, bGetRelatedJobs)

                For Each drRelatedJobs As DataRow In dstRelatedJobs.Tables(0).Rows
                    ' Column 0 of GetAllRelatedJobs is JobID, and that set includes the job itself
                    ' unless it is completed.
                    lRelatedJobID = drRelatedJobs(0)

                    ' With bAndChildJobs, each related job contributes its own child set, which
                    ' also includes the related job itself.
                    If bAndChildJobs = True Then
                        dstChild = GetAllChildJobs(lRelatedJobID, True, False)

                        For Each drChild As DataRow In dstChild.Tables(0).Rows
                            If strChildJobIDs > " " Then strChildJobIDs += ", "
                            strChildJobIDs &= drChild(0)
                        Next
                    Else
                        If strChildJobIDs > " " Then strChildJobIDs += ", "
                        strChildJobIDs &= lRelatedJobID
                    End If
                Next

            End If

            If bWithinTxn = False Then
                _typConnection.dbcConnector.BeginTransaction()
            End If

            ' RequestCompletion <> 1 keeps the first requester and date on jobs that are already
            ' flagged, and completed jobs are never touched.
            strSQL = "UPDATE MFG_Job SET "
            strSQL += "RequestCompletion = 1 "
            strSQL += ", RequestCompletionUserID = " & lUserID
            strSQL += ", RequestCompletionDate = GetDate() "
            strSQL += " WHERE ID IN (" & strChildJobIDs & ")"
            strSQL += " AND RequestCompletion <> 1"
            strSQL += " AND StatusID <> " & lCompletedID

            If bUnDo = True Then
                ' Undo replaces the whole statement. It clears only the flag and leaves the
                ' earlier user and date in place.
                strSQL = "UPDATE MFG_Job SET "
                strSQL += "RequestCompletion = 0 "
                strSQL += " WHERE ID IN (" & strChildJobIDs & ")"
                strSQL += " AND RequestCompletion = 1"
                strSQL += " AND StatusID <> " & lCompletedID

            End If
            _dbcConnector.ExecTransaction(strSQL)

            If bWithinTxn = False Then
                _typConnection.dbcConnector.CommitTransaction()
            End If

            ' An empty string signals success to the caller.
            MFGJobCompleteRequest = ""

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' The exception message becomes the return value after it has been reported to the
            ' handler.
            MFGJobCompleteRequest = ex.Message
        End Try

        Return MFGJobCompleteRequest

    End Function
    ''' <summary>
    ''' Completes a job, and as chosen its children and its work-centre related jobs, one job at a
    ''' time. For each job it builds parts lists for the outstanding and the full quantity,
    ''' allocates bins, writes a completion line and parts used, and saves the job as completed. It
    ''' returns "" or a message about the last problem met. The bin update for the original job runs
    ''' at the end.
    ''' </summary>
    Public Function MFGJobComplete( _
                                     ByVal lJobID As Long, _
                                     ByVal lUserID As Long, _
                                     ByVal typConnection As clsConnectionVars, _
                                     Optional ByVal bAndChildJobs As Boolean = True, _
                                     Optional ByVal bGetRelatedJobs As Boolean = False _
                                 ) As String
        Dim strCompletedMsg As String = ""

        Try
            Dim drThisJob As New cls_MFG_Job
            Dim drTopMostJob As New cls_MFG_Job

            Dim bPartsUsedOK As Boolean = True
            Dim bUpdateOK As Boolean = True
            Dim lChildJobCount As Integer
            Dim dstChildJobs As DataSet
            Dim dstChild As New DataSet
            Dim strChassisSQL As String = ""

            Dim decAdjustedQty As Decimal
            Dim decFullQty As Decimal
            Dim lLoopJobID As Long

            ' Format gives a string that converts back to a Date, which drops fractions of a
            ' second. Every job completed in this call therefore gets the same timestamp.
            Dim dtmDateCompleted As Date = Format(Date.Now, "yyyy/MM/dd HH:mm:ss")

            ' lLoopJobID keeps the requested ID, because lJobID is reused for each job inside the
            ' loops.
            lLoopJobID = lJobID

            Dim lCompletedID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 5)
            Dim lCancelledID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", -1)

            Dim dvMFGPartsAdjusted As DataView
            Dim dvMFGPartsFull As DataView
            Dim dstVariations As DataView
            Dim clsMFGProcess As New clsMFGJobProcess(_typConnection)
            Dim dstMFGJobBins As DataSet

            Dim bUpdateVariations As Boolean = False
            Dim bUpdatePartsUsed As Boolean = True
            Dim dblUsedChassis As Long = clsParamVar.GetID(_typConnection, "CHASSIS_STATUS", 3)

            drThisJob = GetMFG_Job(lJobID, False, True)
            ' An already completed or cancelled job returns "" with no message and no work done.
            If drThisJob.StatusID = lCompletedID Or drThisJob.StatusID = lCancelledID Then Return ""

            drTopMostJob = GetMFG_Job(drThisJob.TopMostJobID, False, True)
            ' A job with no warehouse uses the top-most job's warehouse, and the same fallback is
            ' applied to each job inside the loop.
            If drThisJob.WarehouseID = 0 Then drThisJob.WarehouseID = drTopMostJob.WarehouseID

            ' When bGetRelatedJobs is False this set is the single job, provided it is not
            ' completed.
            dstChildJobs = GetAllRelatedJobs(lJobID, bGetRelatedJobs)

            For Each drChildJobs2 As DataRow In dstChildJobs.Tables(0).Rows

                lJobID = drChildJobs2(0)

                If bAndChildJobs = True Then
                    ' With the parent included, row 0 is the related job itself and later rows are
                    ' its descendants in sequence order.
                    dstChild = GetAllChildJobs(lJobID, True, False)
                    lChildJobCount = dstChild.Tables(0).Rows.Count
                Else
                    lChildJobCount = 1
                End If


                ' Counting down from the last row completes descendants before their ancestors.
                ' For rows 10, 11 and 12 the order is 12, 11, 10. Without child jobs, the count
                ' starts at 1 and is zeroed so there is exactly one pass.
                Do While lChildJobCount > 0
                    lChildJobCount -= 1
                    If bAndChildJobs = True Then
                        lJobID = dstChild.Tables(0).Rows(lChildJobCount)(0)
                    Else
                        lChildJobCount = 0
                    End If

                    drThisJob = GetMFG_Job(lJobID, False, True)
                    If drThisJob.WarehouseID = 0 Then drThisJob.WarehouseID = drTopMostJob.WarehouseID

                    ' Completed children are skipped. Only the requested job itself ends the whole
                    ' call, with a message.
                    If drThisJob.StatusID = lCompletedID Then
                        If lJobID = lLoopJobID Then
                            MFGJobComplete = "Job " & drThisJob.JobNumber & " is completed. "
                            Exit Function
                        End If
                        Continue Do
                    End If

                    If drThisJob.StatusID = lCancelledID Then
                        If lJobID = lLoopJobID Then
                            MFGJobComplete = "Job " & drThisJob.JobNumber & " is cancelled. "
                            Exit Function
                        End If
                        Continue Do
                    End If


                    ' Get Additional Job Details
                    GetMFGJob_AdditionalDetails(drThisJob)

                    ' update Jobs to Completed 
                    drThisJob.LastUserID = lUserID
                    drThisJob.DateCompleted = dtmDateCompleted
                    drThisJob.StatusID = lCompletedID
                    drThisJob.LastCompletionDate = dtmDateCompleted

                    ' Populate Parts
                    decAdjustedQty = drThisJob.Quantity - drThisJob.CompletedQuantity
                    ' Use Adjusted Qty To Determine Variance
                    dstVariations = GetBOMParts(drThisJob, decAdjustedQty, True)
                    ApplyVariations(drThisJob, dstVariations, True)

                    ' Rows with a zero quantity are filtered out. dvMFGPartsAdjusted keeps this
                    ' view before dstVariations is reassigned for the full quantity.
                    dstVariations.Table.AcceptChanges()
                    dstVariations.RowFilter = "Quantity <> 0"
                    dvMFGPartsAdjusted = dstVariations
                    ' Use Job Quantity To Get the Parts for the full Job Quantity
                    dstVariations = GetBOMParts(drThisJob, drThisJob.Quantity, True)
                    ApplyVariations(drThisJob, dstVariations, True)

                    dstVariations.Table.AcceptChanges()
                    dstVariations.RowFilter = "Quantity <> 0"
                    dvMFGPartsFull = dstVariations

                    ' ---------------------------------------------------------------
                    ' Populate the Dataset (not a view) 
                    ' with the outstanding Qty and the full Job Qty
                    ' --------------------------------------------------------------- 
                    decFullQty = drThisJob.Quantity - drThisJob.CompletedQuantity
                    dstMFGJobBins = PopulateDtsVarAllocate(drThisJob, decFullQty, drThisJob.Quantity)

                    ' Create Completion Line
                    bUpdateOK = CreateACompletionLine(drThisJob)
                    ' A failed step records its message and moves on to the next job. Later
                    ' failures overwrite the message, so only the last one is returned.
                    If bUpdateOK = False Then
                        strCompletedMsg = "Problem completing Job (Completion Lines)  " & drThisJob.JobNumber
                        Continue Do
                    End If

                    ' This is recomputed from the job's current fields after
                    ' CreateACompletionLine, which receives drThisJob.
                    decAdjustedQty = drThisJob.Quantity - drThisJob.CompletedQuantity
                    ' PopulatePartsUsed And Stock  
                    bPartsUsedOK = PopulatePartsUsed(decAdjustedQty, drThisJob, dstMFGJobBins, typConnection)
                    If bPartsUsedOK = False Then
                        strCompletedMsg = "Problem completing Job (Parts Used) " & drThisJob.JobNumber
                        Continue Do
                    End If

                    ' Mark as Complete In Database
                    drThisJob.OutstandingQuantity = 0.0
                    drThisJob.CompletedQuantity = drThisJob.Quantity

                    bUpdateVariations = False ' Do we need to update the Job Variations list ?
                    bUpdatePartsUsed = True
                    ' The parts-used result and both part views are passed along so UpdateMFG_Job
                    ' can save the parts together with the job.
                    bUpdateOK = UpdateMFG_Job(drThisJob _
                                                 , bPartsUsedOK, _
                                                 dstMFGJobBins, _
                                                 dvMFGPartsAdjusted, _
                                                 dvMFGPartsFull, _
                                                 bUpdatePartsUsed, _
                                                 bUpdateVariations _
                                                )

                    If bUpdateOK = False Then
                        strCompletedMsg = "Problem completing Job (in Update) " & drThisJob.JobNumber
                        ' A failed update abandons the rest of this related job's child set, but
                        ' the outer loop still moves on to the next related job.
                        Exit Do
                    End If

                    If drThisJob.ChassisID > 0 Then
                        ' The chassis is set to the status looked up under CHASSIS_STATUS code 3.
                        ' The result of ExecSQL is not checked.
                        strChassisSQL = "UPDATE MFG_Chassis set StatusID = " & dblUsedChassis & " WHERE ID = " & drThisJob.ChassisID
                        _dbcConnector.ExecSQL(strChassisSQL)
                    End If

                Loop

            Next

            ' The process bin update runs only for the originally requested job, in its own
            ' transaction. It is skipped when BeginTransaction returns False.
            If _dbcConnector.BeginTransaction() = True Then
                clsMFGProcess.UpdateMFG_JobProcessBinID(lLoopJobID, typConnection)

                _dbcConnector.CommitTransaction()
            End If


        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' The exception message replaces any earlier problem message.
            strCompletedMsg = ex.Message
        End Try

        ' An empty string means every visited job completed without a reported problem.
        MFGJobComplete = strCompletedMsg

    End Function

End Class
