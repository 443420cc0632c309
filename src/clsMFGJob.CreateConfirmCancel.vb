Imports DBConnector
Imports CentralHandlerLibrary
Imports ManageParameters
Imports System.ComponentModel
Imports AdvancedTextBox
Imports System.Xml.Serialization
Imports System.Runtime.CompilerServices

Partial Public Class clsMFGJob
    Implements iGetDetails

    ''' <summary>
    ''' INSERTS EACH SUBJOB OF typMFG_Job AND STOPS AT THE FIRST FAILED INSERT. AT iLevel 0 OR BELOW
    ''' THE SUBJOB LIST IS BUILT HERE. AT DEEPER LEVELS typMFG_Job._SubJobs MUST ALREADY BE FILLED.
    ''' </summary>
    Public Function CreateSubJobs(typMFG_Job As cls_MFG_Job, bAllowNegativeStock As Boolean, typConnection As clsConnectionVars,
                                  Optional bWithinTxn As Boolean = False,
                                  Optional dtsVarAllocate As DataSet = Nothing, Optional dtvParts As DataView = Nothing, _
                                  Optional dtvCompleteJob As DataView = Nothing, Optional bIsComplete As Boolean = False, Optional iLevel As Integer = 0, Optional bUpdateCommittedStock As Boolean = True) As Boolean
        Dim bReturn As Boolean = True
        Dim i As Integer
        Dim lParentJobID As Long
        Dim bUseOffsetDays As Boolean

        Try
            If iLevel <= 0 Then

                ' ONLY NEED TO LOAD THIS PARAM ONCE
                Dim clsDV As clsDefaultValueVar = New clsDefaultValueVar(typConnection, "WORK_CENTRE")
                ' OFFSET DAYS ARE ON ONLY WHEN THE WORK CENTRE DEFAULT EQUALS THE NUMERIC VALUE OF
                ' YES. ANY OTHER VALUE LEAVES THEM OFF.
                If clsDV.GetValue_DefaultValue("USE_OFFSET_DAYS") = CDbl(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)) Then
                    bUseOffsetDays = True
                End If

                typMFG_Job._SubJobs = GetSubJobs(typMFG_Job, iLevel, typConnection, 0, bUseOffsetDays, typMFG_Job.Processes)

            End If

            If typMFG_Job._SubJobs IsNot Nothing Then

                ' HAVE TO SAVE THIS AS IS USED IN GETPARENTJOBID()
                _lParentJobID = typMFG_Job.ID
                lParentJobID = typMFG_Job.ID
                If iLevel <= 1 Then
                    _lParentJobID = _lParentJobID0
                End If

                With typMFG_Job

                    For i = 0 To ._SubJobs.Count - 1

                        ._SubJobs(i).JobNumber = " "

                        ' THE LOOKUP BELOW OVERWRITES THIS. THE CURRENT LEVEL'S ID IS PUT BACK
                        ' ONLY WHEN THE LOOKUP FINDS NO JOB.
                        ._SubJobs(i).ParentJobID = lParentJobID
                        ' EVERY SUBJOB GETS THE TOP MOST JOB, RUN REFERENCE AND CHASSIS HELD ON
                        ' THIS INSTANCE, NOT THE VALUES ON typMFG_Job.
                        ._SubJobs(i).TopMostJobID = _lParentJobID0
                        ._SubJobs(i).RunReference = _sRunReference0
                        ._SubJobs(i).ChassisID = _lChassisID0

                        ' INSTRUCT Insert_MFG_Job TO CREATE SUBJOB
                        ._SubJobs(i)._CreateSubJob = True

                        ' START - CR0825 IF THE PROC BOM HAS A PARENT BOM THEN THIS IS THE PARENTJOBID
                        ' IN THE SUBJOB TABLE. SO LOOKUP THE JOB NUMBER OF THE PRODUCT BOM BEING USED
                        ._SubJobs(i).ParentJobID = GetParentJobID(typConnection, _lParentJobID0, ._SubJobs(i).ProductID, ._SubJobs(i).BOMID)
                        ' END - CR0825

                        ' IF GETPARENTJOBID() IS ZERO THEN USE THE ID OF THE CURRENT LEVEL
                        If ._SubJobs(i).ParentJobID = 0 Then
                            ._SubJobs(i).ParentJobID = lParentJobID
                        End If

                        ' PASS BOOLEAN TO MAKE TOP LEVEL JOBS NUMBERED ACCORDING TO SETUP
                        bReturn = InsertMFG_Job(._SubJobs(i), bAllowNegativeStock, typConnection, True, dtsVarAllocate, dtvParts, dtvCompleteJob, bIsComplete, ._SubJobs(i)._iLevel, bUpdateCommittedStock)

                        ' A FAILED INSERT LEAVES THE REMAINING SUBJOBS UNINSERTED. False GOES BACK
                        ' TO THE CALLER, WHICH OWNS ANY TRANSACTION.
                        If Not bReturn Then Exit For

                    Next

                End With

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bReturn = False

        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' RETURNS 0 WHEN NO PROCESS MATCHES OR AN ERROR IS HANDLED. lTopJobID IS A STRING. A VALUE
    ''' THAT IS NOT NUMERIC BECOMES 0, AND THE QUERY THEN LOOKS AT JOBS WITH TopMostJobID = 0.
    ''' </summary>
    Public Shared Function GetParentJobID(typConnection As clsConnectionVars, lTopJobID As String, lProductID As Long, lBOMID As Long) As Long

        Dim sSQL As String = ""
        Dim dsData As DataSet
        Dim lReturn As Long = 0

        Try

            ' CR0825 - GET THE PARENT JOB ID
            ' SUB JOBS WILL BE FOR A JOB OTHER THAN ITS PARENT JOB OR SUBJOB

            Dim lTopID As Long = 0
            Long.TryParse(lTopJobID, lTopID)

            sSQL = "SELECT PRC.JobID FROM MFG_JobProcess PRC "
            sSQL &= " JOIN MFG_Job JOB on JOB.ID = PRC.JobID "
            sSQL &= " WHERE JOB.TopMostJobID = " & lTopID
            sSQL &= " AND PRC.ProductID = " & lProductID
            sSQL &= " AND PRC.OtherBOMID = " & lBOMID
            ' WHEN SEVERAL PROCESSES MATCH, THE ONE WITH THE HIGHEST PROCESS ID WINS.
            sSQL &= " ORDER BY PRC.ID DESC "

            dsData = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dsData) = TrueFalseErrorType.False Then
                lReturn = dsData.Tables(0).Rows(0).Item("JobID").ToString
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lReturn

    End Function

    ''' <summary>
    ''' RETURNS True WITHOUT CREATING ANYTHING WHEN A MATCHING JOB ALREADY EXISTS. RETURNS False
    ''' WHEN THE PRODUCT HAS NO DEFAULT ROUTING. WITH bWithinTxn SET, THE CALLER'S TRANSACTION IS
    ''' USED AND THE CALLER MUST COMMIT OR ROLL BACK.
    ''' </summary>
    Public Shared Function MakeProduct(typConnection As clsConnectionVars, lProductID As Long, decSOHQuantity As Decimal,
                                       lWarehouseID As Long, lMFGWarehouseID As Long, lSalesOrderLineID As Long, lChassisID As Long,
                                       bCheckUnique As Boolean, bWithinTxn As Boolean, Optional bComplete As Boolean = True) As Boolean

        Dim bReturn As Boolean = False
        Dim dsData As DataSet
        Dim lMFGStatusNew As Long
        Dim lMFGStatusCancelled As Long

        Dim typProc As cls_MFG_BOMProcess
        Dim i As Integer

        Dim bAllowNegativeStock As Boolean
        Dim bCreateSubJob As Boolean
        Dim dtsVarAllocate As DataSet
        Dim dtvParts As DataView
        Dim dtvCompleteJob As DataView
        Dim bIsComplete As Boolean
        Dim iLevel As Integer
        Dim bUpdateCommittedStock As Boolean

        Dim clsSub As clsMFGJob
        Dim bTxnOpen As Boolean = False

        Try

            Dim sSQL As String = ""
            Dim sRunReference As String = ""
            Dim typMFGJOb As New cls_MFG_Job

            ' STATUS ENUM 2 IS USED FOR THE NEW JOB. ENUM -1 IS THE CANCELLED STATUS, LEFT OUT OF
            ' THE PROCESS LEVEL CHECK.
            lMFGStatusNew = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", 2, ReturnTypes.NumField1, False)
            lMFGStatusCancelled = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", -1, ReturnTypes.NumField1, False)

            Dim lWorkCentreID As Long = 0

            ' CHECK MFG JOB DOESNT EXISTS
            If lMFGWarehouseID <= 0 Then
                ' DEFAULT TO FINISHED GOODS WAREHOUSE IF NO WHSE PASSED
                lMFGWarehouseID = lWarehouseID
            End If

            ' CR0592 - CHECK IF A JOB EXISTS FOR THIS JOB SALESORDERLINEID 
            If lChassisID > 0 And bCheckUnique Then

                ' THIS CHECK IGNORES STATUS, SO A CANCELLED JOB FOR THE SAME PRODUCT AND CHASSIS
                ' STILL COUNTS AS EXISTING.
                sSQL = "SELECT MFG_Job.ID from MFG_Job where ProductID = " & lProductID & " AND ChassisID = " & lChassisID
                dsData = typConnection.dbcConnector.GetDataSet(sSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dsData) = TrueFalseErrorType.False Then
                    ' JOB EXISTS - EXIT
                    Return True
                End If

                ' ALSO FINDS THE PRODUCT AS A PROCESS INSIDE ANOTHER NON CANCELLED JOB ON THE SAME
                ' CHASSIS.
                sSQL = "SELECT JOB.ID from MFG_Job JOB "
                sSQL &= " LEFT JOIN MFG_JobProcess JPR on JPR.JobID = JOB.ID "
                sSQL &= " WHERE JPR.ProductID = " & lProductID & " AND JOB.ChassisID = " & lChassisID
                sSQL &= " AND JOB.StatusID <> " & lMFGStatusCancelled

                dsData = typConnection.dbcConnector.GetDataSet(sSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dsData) = TrueFalseErrorType.False Then
                    ' JOB EXISTS - EXIT
                    Return True
                End If
            End If

            If lSalesOrderLineID > 0 And bCheckUnique Then

                ' THE SALES ORDER LINE CHECK ALSO IGNORES STATUS.
                sSQL = "SELECT MFG_Job.ID from MFG_Job "
                sSQL &= " where ProductID = " & lProductID & " AND SalesOrderLineID = " & lSalesOrderLineID

                dsData = typConnection.dbcConnector.GetDataSet(sSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dsData) = TrueFalseErrorType.False Then
                    ' JOB EXISTS - EXIT
                    Return True
                End If

            End If

            sRunReference = ""

            ' CR0454 - ADDED TO UPDATE RUNREFERENCE ON NEW JOBS IF A CHASSISID IS USED                    
            sSQL = "SELECT MAX(RunReference) from MFG_Job where ChassisID = " & lChassisID

            ' ONLY WANT TO GET UNCOMPLETED RUNREFERENCES
            sSQL &= " AND DateCompleted is NULL "
            ' THIS RUNS EVEN WHEN lChassisID IS 0. IT THEN TAKES THE LARGEST OPEN RUN REFERENCE
            ' AMONG JOBS WITH ChassisID = 0.
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dsData) = TrueFalseErrorType.False Then
                ' MAX RETURNS ONE NULL ROW WHEN NOTHING MATCHES, SO THE REFERENCE STAYS EMPTY.
                If Not IsDBNull(dsData.Tables(0).Rows(0).Item(0)) Then
                    sRunReference = dsData.Tables(0).Rows(0).Item(0)
                End If
            End If

            typMFGJOb = New cls_MFG_Job

            With typMFGJOb
                .JobDate = Today
                .WarehouseID = lMFGWarehouseID
                .FGWarehouseID = lWarehouseID
                .SalesOrderLineID = lSalesOrderLineID
                .RunReference = sRunReference
                .StatusID = lMFGStatusNew

                ' CR0454
                .ChassisID = lChassisID

                .IsRunReleased = YesNoType.Yes

                .ScheduledStartDate = Today
                .ScheduledFinishDate = Today
                .DateRequired = Today
                .SpecialJobFlag = 1
                .Quantity = CDbl(decSOHQuantity)
                .ProductID = lProductID
                .CompletedQuantity = 0
                ' NOTHING IS COMPLETED YET, SO OUTSTANDING EQUALS QUANTITY. FOR EXAMPLE
                ' decSOHQuantity 5 GIVES QUANTITY 5 AND OUTSTANDING 5.
                .OutstandingQuantity = .Quantity - .CompletedQuantity
                ._CreateSubJob = True

                ' INSERT ALL SUBJOBS
                ._CreateAllLevels = True
                ._UseExistingStock = True

            End With

            ' 20120227 CR0792 MAKEPRODUCT SHOULD CREATE SUBJOBS IF ROUTING IS AVAILABLE
            bReturn = LoadRouting(typConnection, typMFGJOb)

            ' LoadRouting CAN RETURN True AFTER IT HAS HANDLED AN ERROR, SO THE ROUTING ID DECIDES
            ' WHETHER TO GO ON.
            If typMFGJOb.RoutingID = 0 Then
                Return False
            End If

            Dim iPos As Integer = 0

            For i = 0 To typMFGJOb.Processes.Length - 1

                typProc = typMFGJOb.Processes(i)

                iPos += 1
                ' SORTING POSITIONS START AT 1 AND FOLLOW THE ROUTING'S PROCESS ORDER.
                typProc.SortingPosition = iPos

                If typProc.OtherBOMID > 0 Then

                    ' GET THE OTHER BOM DETAILS FOR THE DESCRIPTION         
                    typProc.OtherBOMName = typProc._Description

                    ' GET THE WORKCENTREID FOR THE SUBJOB BOM PROCESS IF IT WAS LEFT BLANK
                    If typProc.WorkCentreID = 0 Then
                        typProc.WorkCentreID = GetJobWorkCentreID(typConnection, typProc.OtherBOMID, lWorkCentreID)
                    End If

                End If

                ' 20110110 CR0221 ADD SOH QTY
                With typProc

                    '<PROC ID="375" ParentBOMID="296" PartOfBOMID="298" ComponentLevel="0" Quantity="1" autoset="0" ParentMultiplier="1" ParentDebitAssembly="1" Description="PRODUCT ID: GP000132" OtherBOMID="-1" RoutingID="1" ProductID="59" BOMID="298">

                    ' 20130913 CR0221_01 REMOVED IFF STATUMENT SO SOH QTY ONLY = 0 IF PARENTDEBITASSEMBLYONLY IS
                    ' 20130910 CR0221 IF COMPONENTLEVEL IS ZERO THEN SOHQTY = MFG JOB MAIN QTY
                    If .TopLevel = 0 Then

                        ' 20130913 ONLY DONT DEBIT STOCK  IF PARENT IS MFG PROD AND AUTOCREATE CHASSIS AND NO ACTUAL CHASSIS NAME HAS BEEN CREATED YET IN MFG_JOB.CHASSIS
                        If Not ._ParentDebitAssemblyOnly Then

                            ' 2013011 CR0221 IF PROC HAS A PARENT QUANTITY THEN USE THE PARENT QTY THIS LETS A JOB BE PRINTED TO MAKE 5 CHASSIS DIRECTLY FROM THE ROUTING DESIGN
                            If ._ParentMultiplier > 0 Then

                                ' FOR EXAMPLE, PARENT MULTIPLIER 5 AND QUANTITY 1 GIVE SOH
                                ' QUANTITY 5. PROCESSES BELOW THE TOP LEVEL KEEP THE SOH QUANTITY
                                ' THEY WERE LOADED WITH.
                                .SOHQuantity = (._ParentMultiplier * .Quantity)

                            Else

                                .SOHQuantity = .Quantity

                            End If
                        Else
                            ' A PARENT THAT ONLY DEBITS THE ASSEMBLY TAKES NO STOCK FOR THIS
                            ' PROCESS.
                            .SOHQuantity = 0
                        End If

                    End If

                End With

                ' DON'T INCLUDE THE DEPTH OF UNCOMPLETED LOWER LEVEL JOBS
                ' LOWERERLEVEL JOBS WILL ALWAYS BE FABRICATED
                ' THEY WILL BE RECREATED BY THE INSERT_JOB_PROCESS FUNCTION

                typMFGJOb.Processes(i) = typProc

            Next

            bAllowNegativeStock = True
            bCreateSubJob = True
            dtsVarAllocate = Nothing
            dtvParts = Nothing
            dtvCompleteJob = Nothing

            bIsComplete = False

            ' AN EMPTY ARRAY RATHER THAN Nothing, SO THE JOB STARTS WITH NO VARIANCE LINES.
            typMFGJOb.VarianceLines = New cls_MFG_JobVariance() {}

            bUpdateCommittedStock = True

            clsSub = New clsMFGJob(typConnection)

            bReturn = True

            ' WITH bWithinTxn SET, NO TRANSACTION IS STARTED OR COMMITTED HERE.
            If Not bWithinTxn Then
                If Not typConnection.dbcConnector.BeginTransaction Then
                    bReturn = False
                    GoTo ExitProc
                End If
                bTxnOpen = True
            End If

            bReturn = clsSub.InsertMFG_Job(typMFGJOb, bAllowNegativeStock, typConnection, bCreateSubJob, dtsVarAllocate, dtvParts, dtvCompleteJob, bIsComplete, iLevel, bUpdateCommittedStock)

            If Not bWithinTxn Then
                If bReturn Then
                    bReturn = typConnection.dbcConnector.CommitTransaction
                End If
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                End If
                bTxnOpen = False
            End If

            ' COMPLETION RUNS ONLY WHEN THE INSERT LEFT A TOP MOST JOB ID ON clsSub. OUTSIDE A
            ' TRANSACTION IT RUNS AFTER THE COMMIT.
            If bReturn And bComplete And clsSub._lParentJobID0 > 0 Then

                ' 20131111 WE SHOULD ALLOW PARTIALLY COMPLETE WHERE POSSIBLE
                If bWithinTxn Then
                    ' INSIDE THE CALLER'S TRANSACTION, COMPLETION GOES THROUGH THE REQUEST FORM
                    ' AND GETS bWithinTxn.
                    clsSub.MFGJobCompleteRequest(clsSub._lParentJobID0, typConnection.chlHandler.UserID, True, False, False, bWithinTxn)
                Else
                    clsSub.MFGJobComplete(clsSub._lParentJobID0, typConnection.chlHandler.UserID, typConnection, True, False)
                End If

            End If


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            If bTxnOpen Then
                typConnection.dbcConnector.RollbackTransaction()
                bReturn = False
            End If

        End Try

ExitProc:

        MakeProduct = bReturn

    End Function

    ' GET THE MAIN MFG JOB LAYOUT AND PROCESS LAYOUT
    Private Shared Function LoadRouting(typConnection As clsConnectionVars, ByRef typMFGJOb As cls_MFG_Job) As Boolean

        ' FILLS typMFGJOb FROM THE PRODUCT'S DEFAULT ROUTING: ROUTING, BOM, OPERATION LINES AND
        ' PROCESSES. IF NO DEFAULT ROUTING IS FOUND, ROUTING ID 0 IS LOADED.
        Dim iPos As Integer
        Dim sSQL As String
        Dim dsData As DataSet
        Dim lRoutingID As Long
        Dim typRoutingDetail As cls_MFG_RoutingDetail
        Dim vwData As DataView
        Dim i As Integer
        Dim typMFGJobOperation As cls_MFG_JobOperation

        Try

            Dim clsMFGJobProc As New clsMFGJobProcess(typConnection)
            Dim clsRoutingOp As New clsMFGJobOperation(typConnection)
            ' GET THE MFG JOB BOM
            Dim typBOM As New cls_MFG_BOM
            Dim vwOperationLines As DataView = Nothing

            sSQL = ""
            Dim lProductDefaultRouting As Long = 0
            sSQL = clsRoutingDetail.GetSQL_GetProductDefaultRoutingID(typMFGJOb.ProductID, typConnection, 0)
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dsData) = TrueFalseErrorType.False Then
                ' ONLY THE FIRST ROW'S ID IS USED WHEN SEVERAL ROWS COME BACK.
                lProductDefaultRouting = dsData.Tables(0).Rows(0)("ID")
            End If

            lRoutingID = lProductDefaultRouting
            typMFGJOb.RoutingID = lRoutingID
            Dim oLoadDetails As Object = True
            ' LOAD THE ROUTING AND BOM DETAILS
            typRoutingDetail = clsRoutingDetail.GetMFG_RoutingDetail(lRoutingID, typConnection, False, oLoadDetails)
            typMFGJOb.RoutingDetails = typRoutingDetail
            ' GET THE BOM DETAILS FROM THE ROUTING WORK CENTRE BOM
            typMFGJOb.BOMDetails = typRoutingDetail.BOMDetails

            typMFGJOb._PreviousQuantity = 0

            ' GET THE LISTS OF LAYOUT LINES
            vwData = clsRoutingOperation.GetRoutingOperationLines(lRoutingID, typConnection, oLoadDetails)

            ' COPY THE LAYOUT LINES TO THE OPERATION LINES
            If vwOperationLines Is Nothing Then
                ' vwOperationLines IS ALWAYS Nothing AT THIS POINT, SO THE EMPTY JOB OPERATION
                ' VIEW IS FETCHED HERE.
                vwOperationLines = clsRoutingOp.GetMFGJobOperationLines(0)
            ElseIf vwOperationLines.Count > 0 Then
                vwOperationLines.Table.Rows.Clear()
                vwOperationLines.Table.AcceptChanges()
            End If
            ' MERGE THE LAYOUT LINES INTO THE OPERATION LINES
            vwOperationLines.Table.DataSet.Merge(vwData.Table.DataSet)

            ' REVERSE ENGINEERED IN clsMFGJob.AddItemsToDataView AND in FUNCTION BELOW
            ' STORE THE SOURCE PROCESS ID AND BOM LINE ID IN THE VIEW
            If vwOperationLines.Count > 0 Then

                For i = 0 To vwOperationLines.Count - 1

                    With vwOperationLines(i)

                        ' COPY THE ID TO A NEW COLUMN
                        .Item("RoutingOpID") = .Item("ID")                                 ' JOB OP LINE ID
                        .Item("RoutQuantity") = .Item("Quantity")
                        .Item("RoutSetupHours") = .Item("SetupHours")
                        .Item("RoutFabHours") = .Item("FabricationHours")

                    End With

                Next

            End If

            ' LOAD THE ROUTING OPERATIONS INTO THE CLASS OBJECT FOR SAVING
            Try

                ' BECAUSE THE POSSIBILTY OF DUPLICATE IDS NOT LISTED IN COLUMN
                typMFGJOb.OperationLines = New cls_MFG_JobOperation() {}

                For i = 0 To vwOperationLines.Count - 1

                    typMFGJobOperation = clsRoutingOp.Populate_MFG_JobOperation(vwOperationLines, i)
                    iPos = typMFGJOb.OperationLines.Length
                    ' THE ARRAY GROWS BY ONE FOR EACH VIEW ROW, SO LINES KEEP THE VIEW ORDER.
                    ReDim Preserve typMFGJOb.OperationLines(iPos)
                    typMFGJOb.OperationLines(iPos) = typMFGJobOperation

                Next

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                ' FAILING HERE LEAVES THE JOB WITHOUT ITS BOM ID AND PROCESSES.
                Return False
            End Try

            ' COPY THE BOM ID AND PROCESSES TO THE JOB
            typMFGJOb.RoutingID = typRoutingDetail.ID
            typMFGJOb.WorkCentreID = typRoutingDetail.WorkCentreID
            typMFGJOb.BOMID = typRoutingDetail.BOMID

            ' COPY THE PROCESSES INTO THE MFG JOB
            typMFGJOb.Processes = typRoutingDetail.BOMDetails.Processes

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' ERRORS CAUGHT BY THE OUTER HANDLER STILL END WITH True.
        LoadRouting = True

    End Function

#Region "New JOB Functions"

    ''' <summary>
    ''' ONLY A JOB IN STATUS ENUM 6 IS ACCEPTED. COMMITMENTS ARE ROLLED BACK, STOCK IS COMMITTED AND
    ''' STATUS IS SET TO ENUM 2, ALL IN ONE TRANSACTION. IF THE TRANSACTION CANNOT START, False IS
    ''' RETURNED WITH NO MESSAGE.
    ''' </summary>
    Public Function ConfirmForecastJob(lJobID As Long) As Boolean

        Dim typJob As cls_MFG_Job
        Dim bReturn As Boolean
        Dim bTxnOpen As Boolean = False

        Try

            Dim sSQL As String = ""
            Dim clsVariance As New clsMFGJobVariance(_typConnection)

            typJob = GetMFG_Job(lJobID, False, True)

            ' REQUIRES JOB TO BE FABRICATED
            If typJob.StatusID <> clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 6, ReturnTypes.NumField1, False) Then

                _chlHandler.MLMsg_Handler("clsMFGJob_4", MsgBoxStyle.Exclamation)
                Return False

            End If

            ' GET VARIANCE LINES SO WE KNOW WHAT STOCK NEEDS DEBITING
            clsVariance.PopulateVarianceLines(typJob)

            With _dbcConnector

                If .BeginTransaction Then

                    bTxnOpen = True

                    ' ROLL BACK COMITTED STOCK ONLY
                    sSQL = GetSQL_RollbackCommitments(typJob, True)

                    bReturn = .ExecTransaction(sSQL)

                    ' PUT PARENT PROCESS ITEM STOCK IN STOCK
                    If bReturn Then
                        bReturn = CommitStock(typJob, False)
                    End If

                    ' AND SET STATUS TO UNCONFIREMD
                    If bReturn Then
                        sSQL = GetSQL_UpdateStatus(typJob.ID, clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 2, ReturnTypes.NumField1, False))

                        bReturn = .ExecTransaction(sSQL)
                    End If

                    ' SEE IF WE ARE HAPPY TO CONTINUE
                    If bReturn Then
                        bReturn = .CommitTransaction
                    End If

                    ' ANY FAILED STEP, INCLUDING THE COMMIT ITSELF, ROLLS BACK ALL THREE STEPS.
                    If Not bReturn Then
                        .RollbackTransaction()
                        _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    End If
                    bTxnOpen = False

                End If

            End With

            Return bReturn

        Catch ex As Exception

            If bTxnOpen Then
                _dbcConnector.RollbackTransaction()
            End If
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' GUARDS RUN IN ORDER: ALREADY CANCELLED, PARTLY COMPLETED, PICKED, ACTIVE PICK JOB. THE FIRST
    ''' ONE HIT SHOWS ITS MESSAGE AND RETURNS False.
    ''' </summary>
    Public Function CancelJob(lJobID As Long, Optional bOKifCancelled As Boolean = False) As Boolean

        Dim typJob As cls_MFG_Job

        Try

            Dim sSQL As String = ""
            Dim bCancelled As Boolean = False
            Dim iOldStatus As Integer = 0

            typJob = GetMFG_Job(lJobID, False, True)

            If typJob.StatusID = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 6, ReturnTypes.NumField1, False) Then
                bCancelled = True
            End If

            If typJob.StatusID = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", -1, ReturnTypes.NumField1, False) Then

                ' ALREADY CANCELLED COUNTS AS SUCCESS ONLY WHEN THE CALLER ASKS FOR IT. OTHERWISE
                ' THE NEXT CHECK REJECTS IT.
                If bOKifCancelled Then
                    Return True
                End If

            End If

            If typJob.StatusID = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", -1, ReturnTypes.NumField1, False) Then

                _chlHandler.MLMsg_Handler("clsMFGJob_4", MsgBoxStyle.Exclamation)
                Return False

            End If

            ' NOT ALLOWED TO DELETE PARTIALLY COMPLETE JOBS
            If typJob.CompletedQuantity > 0 Then

                _chlHandler.MLMsg_Handler("clsMFGJob_5", MsgBoxStyle.Exclamation)
                Return False

            End If

            ' NOT ALLOWED TO DELETE A JOB THAT HAS STARTED TO BE PICKED
            If typJob.PickedQty > 0 Then
                _chlHandler.MLMsg_Handler("clsMFGJob_8", MsgBoxStyle.Exclamation)
                Return False
            End If

            If typJob.ActivePickJobID > 0 Then
                _chlHandler.MLMsg_Handler("clsMFGJob_9", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' 20131111 IN A SUBJOB CASE MORE THAN 1 JOB CAN BE PROCESSED AT ANY TIME
            iOldStatus = clsParamVar.GetEnum(_typConnection, "MFG_JOB_STATUS", typJob.StatusID, ReturnTypes.NumField1, False)

            ' REQUIRES JOB TO BE FABRICATED OR CONFIRMED IF SPECIAL JOB
            bCancelled = False
            If iOldStatus = 6 Then
                bCancelled = True
            End If

            ' IF JOB HAS BEEN PROCESSED IN ANY WAY - SEE IF TRANSACTION ROLLBACK /COMMIT IS REQ
            If iOldStatus = 2 Or iOldStatus = 3 Or iOldStatus = 4 Or iOldStatus = 6 Then

                ' ROLLBACK TRANSACTIONS DONE ON JOB
                sSQL = GetSQL_RollbackCommitments(typJob, bCancelled)

            End If

            ' APPENDED SO THE ROLLBACK AND THE STATUS CHANGE RUN TOGETHER IN ONE
            ' CompleteTransaction CALL.
            sSQL &= GetSQL_UpdateStatus(typJob.ID, clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", -1, ReturnTypes.NumField1, False))

            Return clsCommonFunctions.CompleteTransaction(_typConnection, sSQL)

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

End Class
