' Builds a manufacturing job's process list and turns it into a parts list, and also handles job
' lookup and print-version stamping. GetJobData reads the job's process rows and expands each
' sub-BOM node depth-first through the recursive GetOtherBomNodes. It carries a running quantity
' multiplier and a debit-assembly-only flag down to every descendant. GetBOMParts sums leaf
' quantities per product from those processes. ApplyVariations then applies substitute and
' exchange variance lines to that sum. GetPartsList and GetPickJobPartsList combine these steps,
' and the pick list also subtracts already-picked quantities to get what is still outstanding.
Imports AdvancedTextBox
Imports StdGrid
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector

Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails


#Region "Get MFG Job Data"

    ''' <summary>
    ''' Returns a flat array in which each unprocessed row is followed by all of its sub-BOM
    ''' descendants. A job ID of 0, or a missing view, gives an empty array. On an exception the
    ''' entries gathered so far are still returned after the error is reported.
    ''' </summary>
    Public Function GetJobData(lJobID As Long, Optional ByRef lMaxPosition As Long = 0) As cls_MFG_BOMProcess()
        Dim typJobProcesses(-1) As cls_MFG_BOMProcess
        Try
            Dim objJobProcess As New clsMFGJobProcess(Me._typConnection)
            Dim typJobProcess As cls_MFG_BOMProcess

            If lJobID = 0 Then Return typJobProcesses
            ReDim typJobProcesses(-1)

            Dim dtvProcesses As DataView = objJobProcess.GetJobProcessDataView(lJobID)
            If dtvProcesses Is Nothing Then Return typJobProcesses
            ' This second view over the same table is handed to the recursion, which changes its
            ' RowFilter. The view being looped here keeps its own filter, so the index i stays
            ' valid.
            Dim dtvAllProcesses As New DataView(dtvProcesses.Table)

            For i As Integer = 0 To dtvProcesses.Count - 1
                ' Rows reached through the recursion are flagged IsProcessed = 1 in the shared
                ' table. When the outer loop reaches them later, they are skipped instead of being
                ' added a second time at top level.
                If dtvProcesses(i)("IsProcessed").ToString = "0" Then
                    typJobProcess = clsMFGJobProcess.Populate_MFG_JobProcess(Me._typConnection, dtvProcesses, i)
                    ReDim Preserve typJobProcesses(typJobProcesses.Length)
                    typJobProcesses(typJobProcesses.Length - 1) = typJobProcess
                    dtvProcesses(i)("IsProcessed") = 1

                    ' A positive OtherBOMID marks a sub-assembly node. Its own Quantity becomes
                    ' the multiplier for its first-level children, for example 2 units of the
                    ' sub-assembly doubles each child's per-unit quantity.
                    If typJobProcess.OtherBOMID > 0 Then
                        typJobProcess._OtherBOMNodeID = typJobProcess.ID
                        Dim lMultiplier As Decimal = typJobProcess.Quantity
                        Dim typOtherNodes() As cls_MFG_BOMProcess
                        typOtherNodes = GetOtherBomNodes(dtvAllProcesses, typJobProcess.ID, 1, lMultiplier)
                        For j As Integer = 0 To typOtherNodes.Length - 1
                            With typOtherNodes(j)
                                ' The returned array holds every descendant, not only direct
                                ' children. So a debit-assembly-only node excludes its whole
                                ' subtree from GetBOMParts, while the node itself stays in.
                                If typJobProcess.DebitAssemblyOnly = DBConnector.YesNoType.Yes Then
                                    typOtherNodes(j)._ParentDebitAssemblyOnly = True
                                End If
                            End With

                            ReDim Preserve typJobProcesses(typJobProcesses.Length)
                            typJobProcesses(typJobProcesses.Length - 1) = typOtherNodes(j)
                        Next
                    End If
                End If
            Next


        Catch ex As Exception
            Me._chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typJobProcesses
    End Function

    ''' <summary>
    ''' Returns every row under lParentID, depth-first, each row followed by its own descendants.
    ''' Each returned entry is marked as an added BOM node and carries the multiplier handed in for
    ''' its level.
    ''' </summary>
    Private Function GetOtherBomNodes(dtvView As DataView, lParentID As Long, iNestingCounter As Integer, decParentMultiplier As Decimal) As cls_MFG_BOMProcess()
        Dim typJobProcesses(-1) As cls_MFG_BOMProcess

        Try
            Dim typJobProcess As cls_MFG_BOMProcess
            Dim lParentMultiplier As Decimal
            Dim dtvNestedView As DataView = Nothing
            Dim objJobProcess As New clsMFGJobProcess(Me._typConnection)
            ReDim typJobProcesses(-1)

            ' The top-level caller starts the counter at 1. Depth 50 therefore stops the expansion
            ' with a warning and contributes no nodes, which guards against a BOM that refers back
            ' to itself.
            If iNestingCounter = 50 Then
                'limit exceuted
                Me._chlHandler.MLMsg_Handler("clsMFGJob_1", MsgBoxStyle.Exclamation)
                Return typJobProcesses
            End If

            ' This filter narrows dtvView to the parent's direct children. The caller must not
            ' depend on the view's previous filter after this call.
            dtvView.RowFilter = "ParentID = " & lParentID
            For i As Integer = 0 To dtvView.Count - 1
                typJobProcess = clsMFGJobProcess.Populate_MFG_JobProcess(Me._typConnection, dtvView, i)
                typJobProcess._ParentMultiplier = decParentMultiplier
                typJobProcess._IsAddedBOM = YesNoType.Yes
                ReDim Preserve typJobProcesses(typJobProcesses.Length)
                typJobProcesses(typJobProcesses.Length - 1) = typJobProcess
                ' Flags the row in the shared table so that GetJobData's outer loop skips it
                ' later.
                dtvView(i)("IsProcessed") = 1

                If typJobProcess.OtherBOMID > 0 Then
                    typJobProcess._OtherBOMNodeID = typJobProcess.ID
                    ' One nested view is created lazily and reused for every child expansion at
                    ' this level. Each recursive call resets its filter, while dtvView keeps this
                    ' level's filter for the loop index.
                    If dtvNestedView Is Nothing Then dtvNestedView = New DataView(dtvView.Table)
                    ' The multiplier accumulates down the tree. For example, parent multiplier 2
                    ' and this node's Quantity 3 give 6 for its children. A multiplier of zero or
                    ' less restarts from the node's own quantity.
                    If decParentMultiplier > 0 Then
                        lParentMultiplier = decParentMultiplier * typJobProcess.Quantity
                    Else
                        lParentMultiplier = typJobProcess.Quantity
                    End If
                    Dim typOtherNodes() As cls_MFG_BOMProcess = GetOtherBomNodes(dtvNestedView, typJobProcess.ID, iNestingCounter + 1, lParentMultiplier)
                    For j As Integer = 0 To typOtherNodes.Length - 1

                        If typJobProcess.DebitAssemblyOnly = DBConnector.YesNoType.Yes Then
                            typOtherNodes(j)._ParentDebitAssemblyOnly = True
                        End If

                        ReDim Preserve typJobProcesses(typJobProcesses.Length)
                        typJobProcesses(typJobProcesses.Length - 1) = typOtherNodes(j)
                    Next
                End If

            Next

        Catch ex As Exception
            Me._chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typJobProcesses
    End Function

#End Region

#Region "IGetDetails Implementation"
    ''' <summary>
    ''' Resolves a job for the lookup text box, either by ID or by job number (the code search). It
    ''' returns True only when exactly one row matches. On True it writes back the job number, the
    ''' linked BOM name as the description (empty when the job has no BOM), and the ID.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long,
                               ByRef sCode As String,
                               ByRef sDescription As String,
                               ByVal sSearch1 As String,
                               ByVal sSearch2 As String,
                               ByVal eSearch As AdvancedTextBox.eSearchField,
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim sSQL As String
            Dim dtsDetails As DataSet

            sSQL = ""
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [MFG_Job].[ID] "
            sSQL = sSQL & ", MFG_Job.JobNumber "
            sSQL = sSQL & ", MFG_BOM.Name "
            sSQL = sSQL & " FROM [MFG_Job] "
            sSQL = sSQL & " LEFT JOIN [MFG_BOM] ON [MFG_BOM].[ID] = [MFG_Job].[BOMID]"


            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL = sSQL & " WHERE [MFG_Job].[ID] = " & lID
            Else
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL = sSQL & " JobNumber = " & _dbcConnector.Str2SQL(sCode)
                End Select
            End If

            dtsDetails = _dbcConnector.GetDataSet(sSQL)
            Select Case _dbcConnector.DatasetIsEmpty(dtsDetails)
                Case DBConnector.TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' More than one matching job number is treated as ambiguous, so no fields are
                    ' written back.
                    If dtsDetails.Tables(0).Rows.Count > 1 Then Return False
                    sCode = dtsDetails.Tables(0).Rows(0).Item("JobNumber").ToString
                    sDescription = dtsDetails.Tables(0).Rows(0).Item("Name").ToString
                    lID = CLng(dtsDetails.Tables(0).Rows(0).Item("ID"))
                    Return True
            End Select

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function
#End Region

#Region "Print Job Functionality"

    ''' <summary>
    ''' Stamps the job with the given print version. It also stamps the job's variance lines that
    ''' have not been printed yet (PrintVersion = 0). Variances stamped earlier keep their earlier
    ''' version. Both statements go to CompleteTransaction as one batch.
    ''' </summary>
    Public Sub UpdatePrintVersion(lJobID As Long, iVersion As Integer)
        Try
            Dim sSQl As String = ""
            sSQl = "UPDATE MFG_Job SET PrintVersion = " & iVersion & " WHERE ID = " & lJobID & vbNewLine
            sSQl = sSQl & "UPDATE MFG_JobVariance SET PrintVersion = " & iVersion & vbNewLine
            sSQl = sSQl & " WHERE PrintVersion = 0 AND JobID = " & lJobID & vbNewLine
            clsCommonFunctions.CompleteTransaction(Me._typConnection, sSQl)

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds an empty parts table with the column layout that GetBOMParts, ApplyVariations and the
    ''' pick-list code write into. If an error occurs, the DataView returned has no table.
    ''' </summary>
    Public Function InitialisePartsDataview(Optional bInBOMProcessFormat As Boolean = False) As DataView
        Dim dtvParts As New DataView
        Try
            Dim dtsParts As New DataSet
            Dim dtbParts As New DataTable("Table")

            dtbParts.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dtbParts.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            dtbParts.Columns.Add(New DataColumn("ProductDesc", GetType(String)))
            dtbParts.Columns.Add(New DataColumn("Quantity", GetType(Decimal)))
            dtbParts.Columns.Add(New DataColumn("UOMCode", GetType(String)))
            dtbParts.Columns.Add(New DataColumn("UOMDesc", GetType(String)))
            dtbParts.Columns.Add(New DataColumn("IsMakeItem", GetType(Integer)))
            dtbParts.Columns.Add(New DataColumn("OutstandingQty", GetType(Decimal)))
            dtbParts.Columns.Add(New DataColumn("Delete", GetType(Integer)))   'used for pick list
            dtbParts.Columns.Add(New DataColumn("VariationNotApplied", GetType(Integer)))

            ' These extra columns are only filled when GetBOMParts is called with the same flag
            ' set. Rows added later by ApplyVariations leave them unset.
            If bInBOMProcessFormat Then
                dtbParts.Columns.Add(New DataColumn("MakeProduct", GetType(Integer)))
                dtbParts.Columns.Add(New DataColumn("BOMProcessID", GetType(Long)))
                dtbParts.Columns.Add(New DataColumn("OtherBOMID", GetType(Long)))
                dtbParts.Columns.Add(New DataColumn("WorkCentreID", GetType(Long)))
                dtbParts.Columns.Add(New DataColumn("WorkCentre", GetType(String)))
            End If

            dtsParts.Tables.Add(dtbParts)
            ' The table is placed in a DataSet first so that the shared default-setting helper can
            ' be applied to it.
            gcmlFunction.SetDefault(dtsParts, "")
            dtvParts = New DataView(dtbParts)

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvParts
    End Function

    ''' <summary>
    ''' Returns the parts to pick for a fulfilment of decJobQuantity units. Variance lines are
    ''' scaled to that share of the job, and each part is capped at what is still outstanding after
    ''' earlier picks. Rows flagged Delete are removed before returning.
    ''' </summary>
    Public Function GetPickJobPartsList(typMfgJob As cls_MFG_Job, bOutstandingOnly As Boolean, decJobQuantity As Decimal) As DataView
        'job quantity is the fulfillment qty for this pickjob
        Dim dtvParts As New DataView

        Try
            Dim objJobPartUsed As New clsMFGJobPartsUsed(Me._typConnection)
            Dim iRow As Integer

            ' An outstanding-only list always works from the full job quantity, so any fulfilment
            ' quantity passed in is ignored.
            If bOutstandingOnly Then decJobQuantity = typMfgJob.Quantity
            Dim dtvBomParts As DataView = GetBOMParts(typMfgJob, typMfgJob.Quantity)
            ' The outstanding view works on a copy of the table. This leaves dtvBomParts as the
            ' unvaried full-job standard, which GetVariationQty later compares variance quantities
            ' against.
            Dim dtvOutStandingView As New DataView(dtvBomParts.Table.Copy)
            ' Passing True applies each variance line at its full quantity, which suits a
            ' whole-job outstanding figure.
            ApplyVariations(typMfgJob, dtvOutStandingView, True)  'no recursion here
            dtvOutStandingView.RowFilter = ""

            'two copies need to be kept.
            'Job Date's total variation/difference and when applied to the job_partsused table, if there are differences
            'this will produce an outstandingqty record such that the total variation can be honoured in the parts picking
            For iRow = 0 To dtvOutStandingView.Count - 1
                ' Starts outstanding at the full varied quantity. Picks are subtracted next. For
                ' example, 20 required with 15 already picked leaves 5.
                dtvOutStandingView(iRow)("OutstandingQty") = dtvOutStandingView(iRow)("Quantity")
            Next

            Dim dtsPartsUsed As DataSet = objJobPartUsed.GetJobPartsUsed(typMfgJob.ID)

            If Me._dbcConnector.DatasetIsEmpty(dtsPartsUsed) = DBConnector.TrueFalseErrorType.False Then
                Dim dtrPartUsed As DataRow
                For iRow = 0 To dtsPartsUsed.Tables(0).Rows.Count - 1

                    dtrPartUsed = dtsPartsUsed.Tables(0).Rows(iRow)
                    dtvOutStandingView.RowFilter = "ProductID = " & dtrPartUsed.Item("ProductID")
                    ' GetBOMParts and ApplyVariations keep one row per ProductID, so the first
                    ' filtered row is the only one. Picked products that are absent from the list
                    ' are ignored.
                    If dtvOutStandingView.Count > 0 Then dtvOutStandingView(0)("OutstandingQty") -= dtrPartUsed.Item("PickedQty")
                    dtrPartUsed = Nothing
                Next
            End If
            dtvOutStandingView.Table.AcceptChanges()

            If bOutstandingOnly Then
                'for Outstanding picklist, 
                'no need to Get the Normal Bom View , Just return the outstandingview table with 
                dtvParts = dtvOutStandingView
                ' The ProductID filter left over from the picked-quantity loop is cleared inside
                ' this call before the quantities are rewritten.
                PopulateQtyFromOutstanding(dtvParts)

            Else
                ' Builds the parts at the fulfilment quantity. The variations are then scaled by
                ' GetVariationQty against the full-job dtvBomParts.
                dtvParts = GetBOMParts(typMfgJob, decJobQuantity)
                ApplyVariations(typMfgJob, dtvParts, bOutstandingOnly, decJobQuantity, dtvBomParts) 'no recursion here
                dtvParts.RowFilter = ""
                dtvParts.Table.AcceptChanges()

                For iRow = 0 To dtvParts.Count - 1

                    'update qty from outstanding
                    dtvOutStandingView.RowFilter = "ProductID = " & dtvParts(iRow)("ProductID")
                    If dtvOutStandingView.Count > 0 Then
                        ' A part whose full-job quantity is zero is dropped. Otherwise the
                        ' quantity is capped at outstanding, for example 8 needed with 5
                        ' outstanding gives 5. A zero quantity is raised to the outstanding
                        ' amount.
                        If dtvOutStandingView(0)("Quantity") = 0 Then
                            dtvParts(iRow)("Delete") = DBConnector.YesNoType.Yes
                        ElseIf dtvParts(iRow)("Quantity") > dtvOutStandingView(0)("OutstandingQty") Then
                            dtvParts(iRow)("Quantity") = dtvOutStandingView(0)("OutstandingQty")
                        ElseIf dtvParts(iRow)("Quantity") = 0 Then
                            dtvParts(iRow)("Quantity") = dtvOutStandingView(0)("OutstandingQty")
                        End If
                    End If
                Next
            End If

            ' Negative quantities, such as outstanding below zero after over-picking, are clamped
            ' to zero rather than removed.
            For iRow = 0 To dtvParts.Count - 1
                If dtvParts(iRow)("Quantity") < 0 Then dtvParts(iRow)("Quantity") = 0
            Next
            dtvParts.Table.AcceptChanges()

            ' Rows deleted under this filter leave the view, so deleting index 0 repeatedly
            ' empties it. The following AcceptChanges removes those rows from the table for good.
            dtvParts.RowFilter = "Delete = " & DBConnector.YesNoType.Yes
            While dtvParts.Count > 0
                dtvParts.Delete(0)
            End While
            dtvParts.RowFilter = ""

            dtvParts.Table.AcceptChanges()
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return dtvParts

    End Function

    ''' <summary>
    ''' Turns the outstanding view into a pick list. Parts with a zero full-job quantity are flagged
    ''' Delete, and every other part's Quantity is replaced by its OutstandingQty.
    ''' </summary>
    Private Sub PopulateQtyFromOutstanding(dtvOutStanding As DataView)


        Try
            ' The caller may still hold a ProductID filter on this view. Clearing it makes sure
            ' every row is visited.
            dtvOutStanding.RowFilter = ""
            For iRow As Integer = 0 To dtvOutStanding.Count - 1
                If dtvOutStanding(iRow)("Quantity") = 0 Then
                    dtvOutStanding(iRow)("Delete") = DBConnector.YesNoType.Yes
                Else
                    dtvOutStanding(iRow)("Quantity") = dtvOutStanding(iRow)("OutstandingQty")
                End If
            Next
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    ''' <summary>
    ''' Returns the job's full parts requirement, meaning the BOM parts at the job quantity plus
    ''' every variance line at full quantity. Rows are hidden through the view filter, not deleted,
    ''' when they net to zero.
    ''' </summary>
    Public Function GetPartsList(typMFGJob As cls_MFG_Job, Optional bInBOMProcessFormat As Boolean = False) As DataView
        Dim dtvParts As New DataView
        Try
            Dim decJobQuantity As Decimal = typMFGJob.Quantity

            dtvParts = GetBOMParts(typMFGJob, decJobQuantity, bInBOMProcessFormat)
            ApplyVariations(typMFGJob, dtvParts, True)
            dtvParts.Table.AcceptChanges()

            dtvParts.RowFilter = "Quantity <> 0"

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvParts

    End Function

    ''' <summary>
    ''' Sums each qualifying process's quantity per ProductID. The quantity is process Quantity ×
    ''' parent multiplier (when positive) × decJobQuantity. For example, 4 per unit × multiplier 6 ×
    ''' job 10 gives 240. The process array must come from GetJobData so that the multipliers and
    ''' flags are set.
    ''' </summary>
    Private Function GetBOMParts(typMFGJob As cls_MFG_Job, decJobQuantity As Decimal, Optional bInBOMProcessFormat As Boolean = False) As DataView
        Dim dtvParts As New DataView
        Dim rteObj As New cls_MFG_RoutingDetail
        Dim wkcObj As New cls_MFG_WorkCentre
        Try
            Dim dtrParts As DataRow
            dtvParts = InitialisePartsDataview(bInBOMProcessFormat)

            For iRow As Integer = 0 To typMFGJob.Processes.Length - 1
                With typMFGJob.Processes(iRow)
                    ' Only non-top-level processes are counted, and only when no ancestor is
                    ' debit-assembly-only. A process qualifies if it is either a plain part or a
                    ' sub-assembly that is debited as a whole item. Expanded sub-assemblies
                    ' contribute their children instead.
                    If .TopLevel = 0 And Not ._ParentDebitAssemblyOnly And (.OtherBOMID = 0 Or .DebitAssemblyOnly = DBConnector.YesNoType.Yes) Then
                        ' This filter is used to find an existing row for the product, so repeated
                        ' products accumulate into one row. The filter is left set after the loop
                        ' ends.
                        dtvParts.RowFilter = "ProductID = " & .ProductID
                        If dtvParts.Count = 0 Then
                            dtrParts = dtvParts.Table.NewRow
                            dtrParts("ProductID") = .ProductID
                            dtrParts("ProductCode") = ._ProductCode
                            dtrParts("ProductDesc") = ._ProductDesc
                            If ._ParentMultiplier > 0 Then
                                dtrParts("Quantity") = .Quantity * ._ParentMultiplier * decJobQuantity
                            Else
                                dtrParts("Quantity") = .Quantity * decJobQuantity
                            End If

                            dtrParts("UOMCode") = ._UOMCode
                            dtrParts("UOMDesc") = ._UOMDescription
                            If .OtherBOMID > 0 Then
                                dtrParts("IsMakeItem") = 1
                            Else
                                dtrParts("IsMakeItem") = 0
                            End If

                            If bInBOMProcessFormat Then
                                dtrParts("MakeProduct") = ._ProductMakeItem
                                dtrParts("BOMProcessID") = .ID
                                dtrParts("OtherBOMID") = .OtherBOMID

                                'if (Process defined on the BOM Level ) is replaced by AddBOMMethod Or Swap BOM , So
                                'if this is the otherbomnode and its workcentre is zero then 
                                'get the default workcentre from the first route linked to the otherbom

                                If .WorkCentreID <= 0 And .OtherBOMID > 0 Then
                                    ' A sub-assembly without its own work centre takes the one
                                    ' from the default routing detail of its sub-BOM. The code is
                                    ' looked up only when that ID is positive. The result is
                                    ' assigned onto the process entry.
                                    rteObj = clsRoutingDetail.GetMFG_RoutingDetailDefault(Me._typConnection, .OtherBOMID, True, True)
                                    .WorkCentreID = rteObj.WorkCentreID
                                    If (.WorkCentreID > 0) Then
                                        wkcObj = clsWorkCentre.GetMFG_WorkCentre(.WorkCentreID, Me._typConnection)
                                        ._WorkCentreCode = wkcObj.Code
                                    End If
                                End If
                                dtrParts("WorkCentreID") = .WorkCentreID
                                dtrParts("WorkCentre") = ._WorkCentreCode
                            End If
                            dtvParts.Table.Rows.Add(dtrParts)
                        Else
                            ' Adds to the existing product row using the same quantity formula as
                            ' a new row.
                            If ._ParentMultiplier > 0 Then
                                dtvParts(0)("Quantity") += (.Quantity * ._ParentMultiplier * decJobQuantity)
                            Else
                                dtvParts(0)("Quantity") += (.Quantity * decJobQuantity)
                            End If
                        End If
                    End If
                End With
            Next

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvParts

    End Function

    ''' <summary>
    ''' Applies the job's variance lines to the parts view by ProductID, adding a new row when the
    ''' product is missing. If VarianceLines is Nothing, the inner Try traps the failure and the
    ''' method leaves without changes.
    ''' </summary>
    Private Sub ApplyVariations(typMFGJob As cls_MFG_Job, dtvParts As DataView, bOutstandingOnly As Boolean, Optional decJobQty As Decimal = -1, Optional dtvStdParts As DataView = Nothing)
        Try
            Dim dtrNew As DataRow
            Dim decVariationQty As Decimal
            Try
                Dim lngCount As Integer = typMFGJob.VarianceLines.Length
            Catch
                Exit Sub
            End Try

            For iRow As Integer = 0 To typMFGJob.VarianceLines.Length - 1
                With typMFGJob.VarianceLines(iRow)
                    ' With bOutstandingOnly True, each line applies at its full quantity.
                    ' Otherwise it is scaled to the decJobQty share using dtvStdParts, which then
                    ' must not be Nothing.
                    decVariationQty = .Quantity 'full variation qty
                    If Not bOutstandingOnly Then decVariationQty = GetVariationQty(typMFGJob.VarianceLines(iRow), decJobQty, typMFGJob.Quantity, dtvStdParts)   'actual proportion of qty
                    Select Case .VariationType
                        ' Substitute adds the variation quantity to the product as it stands. A
                        ' zero quantity, including the zero that GetVariationQty gives when it
                        ' cannot scale the line, sets VariationNotApplied.
                        Case eMFGJobVariationType.Substitute
                            dtvParts.RowFilter = "ProductID = " & .ProductID
                            If dtvParts.Count = 0 Then
                                dtrNew = dtvParts.Table.NewRow
                                dtrNew("ProductID") = .ProductID
                                dtrNew("ProductCode") = ._ProductCode
                                dtrNew("ProductDesc") = ._ProductDesc
                                dtrNew("UOMCode") = ._UOMCode
                                dtrNew("UOMDesc") = ._UOMDesc
                                dtrNew("IsMakeItem") = ._MakeItem
                                dtrNew("Quantity") = decVariationQty
                                If decVariationQty = 0 Then dtrNew("VariationNotApplied") = DBConnector.YesNoType.Yes
                                dtvParts.Table.Rows.Add(dtrNew)
                            Else
                                dtvParts(0)("Quantity") += decVariationQty
                                If decVariationQty = 0 Then dtvParts(0)("VariationNotApplied") = DBConnector.YesNoType.Yes
                            End If
                        ' Exchange moves quantity from ProductID to NewProductID. For example,
                        ' exchanging 5 turns A's 20 into 15, and B gains 5 or is created with 5.
                        Case eMFGJobVariationType.Exchange
                            dtvParts.RowFilter = "ProductID = " & .ProductID
                            If dtvParts.Count = 0 Then
                                dtrNew = dtvParts.Table.NewRow
                                dtrNew("ProductID") = .ProductID
                                dtrNew("ProductCode") = ._ProductCode
                                dtrNew("ProductDesc") = ._ProductDesc
                                dtrNew("Quantity") = decVariationQty * -1
                                dtrNew("UOMCode") = ._UOMCode
                                dtrNew("UOMDesc") = ._UOMDesc
                                dtrNew("IsMakeItem") = ._MakeItem
                                If decVariationQty = 0 Then dtrNew("VariationNotApplied") = DBConnector.YesNoType.Yes
                                dtvParts.Table.Rows.Add(dtrNew)
                            Else
                                dtvParts(0)("Quantity") += decVariationQty * -1
                                If decVariationQty = 0 Then dtvParts(0)("VariationNotApplied") = DBConnector.YesNoType.Yes
                            End If
                            ' The same zero-quantity marking as for the outgoing product also
                            ' applies to the incoming one.
                            dtvParts.RowFilter = "ProductID = " & .NewProductID
                            If dtvParts.Count = 0 Then
                                dtrNew = dtvParts.Table.NewRow
                                dtrNew("ProductID") = .NewProductID
                                dtrNew("ProductCode") = ._NewProductCode
                                dtrNew("ProductDesc") = ._NewProductDesc
                                dtrNew("Quantity") = decVariationQty
                                dtrNew("UOMCode") = ._NewUOMCode
                                dtrNew("UOMDesc") = ._NewUOMDesc
                                dtrNew("IsMakeItem") = ._NewMakeItem
                                If decVariationQty = 0 Then dtrNew("VariationNotApplied") = DBConnector.YesNoType.Yes
                                dtvParts.Table.Rows.Add(dtrNew)
                            Else
                                dtvParts(0)("Quantity") += decVariationQty
                                If decVariationQty = 0 Then dtvParts(0)("VariationNotApplied") = DBConnector.YesNoType.Yes
                            End If
                    End Select
                End With
            Next

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Scales a variance line to a fulfilment share: (decThisQty / decJobQty) × variance Quantity.
    ''' For example, 4 of 10 units with a variance of −20 gives −8. It only scales when the
    ''' variance's absolute quantity equals the product's full-job standard quantity.
    ''' </summary>
    Private Function GetVariationQty(typVariance As cls_MFG_JobVariance, decThisQty As Decimal, decJobQty As Decimal, dtvStdParts As DataView) As Decimal

        Try
            dtvStdParts.RowFilter = "ProductID = " & typVariance.ProductID
            If dtvStdParts.Count > 0 Then
                ' When the quantities differ, the function result is never assigned and returns
                ' Decimal's default of zero. A decJobQty of zero raises a divide-by-zero error,
                ' which is reported, and the result is also zero.
                If Math.Abs(typVariance.Quantity) = dtvStdParts(0)("Quantity") Then
                    'this is quantity of the std job
                    Dim decStdQty As Decimal = CDec(dtvStdParts(0)("Quantity") / decJobQty)
                    ' The format always gives twelve digits after the point. For example, 2.5
                    ' becomes 2.500000000000, the substring from the point has 13 characters, and
                    ' the result is rounded to that many places.
                    Dim strQtyDP As String = decStdQty.ToString("0.000000000000")
                    Dim iQtySDP As Integer = Len(strQtyDP.Substring(strQtyDP.IndexOf(".")))

                    GetVariationQty = gcmlFunction.RoundNumber((decThisQty / decJobQty) * typVariance.Quantity, iQtySDP)
                End If
            Else
                ' A variance on a product that is not in the standard parts gives zero here, which
                ' ApplyVariations flags as not applied.
                GetVariationQty = 0
            End If
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

#End Region

End Class
