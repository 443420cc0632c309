' Handles the back end of completed manifests, always through typConnection.dbcConnector with SQL
' built by string concatenation. Removing consignments reads each consignment's manifest type and
' physical status, then, inside one transaction per consignment, deletes tracking and possibly
' planning and resets the status. Cost analysis rows are loaded and grouped by manifest ID.
' Barcode scans of a manifest queue move planning records to the scanning depot and may reassign a
' consignment's pickup or delivery depot. Failures are passed to
' typConnection.chlHandler.Err_Handler, and the caller sees False, 0, an empty dictionary or
' Nothing.
Imports System.Text
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Reflection
Imports ICS_Enums
Imports ManageParameters
Imports CommonLibrary.CommonProcedures
Imports AutomatedProduction

Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails




#Region "Remove Consignments From Completed Manifest"

    ''' <summary>
    ''' Each dictionary key is a consignment ID and its value lists manifest line IDs on the
    ''' completed manifest. Consignments are handled one at a time, each in its own transaction, so
    ''' consignments already committed stay committed when a later one fails. An empty dictionary
    ''' skips the loop and returns the default False of bSuccess.
    ''' </summary>
    Public Shared Function RemoveConsignmentsFromCompletedManifest(ByVal dicConsignments As Dictionary(Of Long, List(Of Long)),
                                                                   ByVal typConnection As clsConnectionVars,
                                                                   ByVal typTrackingParams As clsTrackingParams)
        Try

            Dim strSQL As String = ""
            Dim bSuccess As Boolean
            Dim bExtendPlanning As Boolean
            Dim bReturnToPU As Boolean
            Dim bUndoLoad As Boolean
            Dim typManifestLine As cls_TMS_ManifestLine

            ' The three flags are reset for every consignment so that one consignment's decisions
            ' never carry into the next.
            For Each lConsignmentID As Long In dicConsignments.Keys
                bExtendPlanning = False
                bReturnToPU = False
                bUndoLoad = False

                ' Only the first manifest line is read, so its ManifestType decides the path for
                ' every listed line. An empty list throws here, and the Catch then returns False.
                typManifestLine = clsManifestLine.GetTMS_ManifestLine(dicConsignments(lConsignmentID)(0), typConnection)

                ' Type 3 extends planning without reading the status. Type 1 sets bUndoLoad but
                ' still reads the status, so a type 1 consignment whose status maps to 4 gets both
                ' bReturnToPU and bUndoLoad.
                If typManifestLine.ManifestType = 3 Then
                    bExtendPlanning = True
                Else
                    If typManifestLine.ManifestType = 1 Then
                        bUndoLoad = True
                    End If

                    'Find the current physical status of the consignment
                    strSQL = "SELECT PhysicalStatusID FROM TMS_Consignment WHERE ID = " & lConsignmentID
                    Dim dsStatus As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
                    ' When the consignment row is missing (the True case), no flag is set beyond
                    ' bUndoLoad, and only the tracking is removed.
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dsStatus)
                        Case TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False

                        Case TrueFalseErrorType.False
                            ' The stored PhysicalStatusID is turned back into its
                            ' CONSIGN_OPER_STATUS number from NumField1 before it is matched.
                            ' Unmatched numbers leave both flags False.
                            Select Case clsParamVar.GetEnum(typConnection, "CONSIGN_OPER_STATUS", dsStatus.Tables(0).Rows(0)("PhysicalStatusID"), ManageParameters.ReturnTypes.NumField1, False)
                                Case 5, 6, 7
                                    bExtendPlanning = True

                                Case 4
                                    bReturnToPU = True
                            End Select
                    End Select
                End If

                'Begin the transaction
                If Not typConnection.dbcConnector.BeginTransaction Then
                    ' The transaction starts only after all reads, so the status lookup above runs
                    ' outside it.
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If

                'Remove the planning, if appropriate
                If bExtendPlanning Then
                    ' Only planning rows are deleted that belong to this consignment, sit on the
                    ' item lines of the listed manifest lines and have the destination location
                    ' type from typTrackingParams.
                    strSQL = " DELETE FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & lConsignmentID & " AND CNItemLineID IN("
                    strSQL &= "SELECT CNItemLineID FROM TMS_ManifestLine WHERE ID IN("
                    strSQL &= String.Join(",", dicConsignments(lConsignmentID))
                    strSQL &= " )) AND LocationReferenceTypeID = " & typTrackingParams.DestinationLocationID & vbNewLine
                End If

                'Remove the tracking on the completed manifest
                strSQL &= GetSQL_RemoveCompletedTrackingFromManifest(dicConsignments(lConsignmentID), typConnection)

                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

                If bSuccess Then

                    ' Status and customer order updates run only after the deletions succeed, and
                    ' they share the transaction, so a later failure rolls them back together.
                    If bExtendPlanning Then

                        'Update the operational status
                        strSQL = "UPDATE TMS_Consignment SET PhysicalStatusID = CASE WHEN PickupDepotID <> DeliveryDepotID THEN " & vbNewLine
                        strSQL &= clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False) & vbNewLine
                        strSQL &= " ELSE " & vbNewLine
                        strSQL &= clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", 2, ManageParameters.ReturnTypes.NumField1, False) & vbNewLine
                        strSQL &= " END "
                        strSQL &= " FROM TMS_Consignment WHERE ID = " & lConsignmentID & vbNewLine & vbNewLine

                        'If we are extending the planning then force the Customer Order Status to be updated
                        strSQL &= " UPDATE CustomerOrder SET OperationalStatusID = " & clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.InTransit, typConnection)
                        strSQL &= " FROM CustomerOrder " & vbNewLine
                        strSQL &= " INNER JOIN TMS_Consignment ON CustomerOrder.ID = TMS_Consignment.CustomerOrderID "
                        ' The CustomerOrderID > 0 filter skips consignments without an order, and
                        ' the join limits the update to this consignment's own order.
                        strSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID & " AND TMS_Consignment.CustomerOrderID > 0 "

                        bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If

                    ' The bSuccess guard means a failed planning update skips this step and falls
                    ' through to the rollback.
                    If bSuccess AndAlso bReturnToPU Then
                        strSQL = "UPDATE TMS_Consignment SET PhysicalStatusID = " & vbNewLine
                        strSQL &= clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", 2, ManageParameters.ReturnTypes.NumField1, False) & vbNewLine
                        strSQL &= " FROM TMS_Consignment WHERE ID = " & lConsignmentID & vbNewLine & vbNewLine
                        bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If

                    ' Runs after the return-to-pickup step. For a type 1 consignment with status
                    ' 4, the status first becomes the ID for 2 and is then overwritten with the ID
                    ' for 0.
                    If bSuccess AndAlso bUndoLoad Then
                        strSQL = "UPDATE TMS_Consignment SET PhysicalStatusID = " & vbNewLine
                        strSQL &= clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", 0, ManageParameters.ReturnTypes.NumField1, False) & vbNewLine
                        strSQL &= " FROM TMS_Consignment WHERE ID = " & lConsignmentID & vbNewLine & vbNewLine
                        bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

                    End If

                End If

                ' A failed commit also sets bSuccess False, so it reaches the rollback branch
                ' below.
                If bSuccess Then
                    bSuccess = typConnection.dbcConnector.CommitTransaction

                End If

                ' Any failure rolls back only the current consignment, reports the connector's
                ' last error and stops the loop, leaving the remaining keys untouched.
                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                End If
            Next

            ' When the loop ends this is True, because every iteration that failed has already
            ' returned False.
            Return bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

#End Region


#Region "Get Manifest Data with Consignment Cost, using GetManifestConsignmentCost function"

    ''' <summary>
    ''' Returns manifest-consignment cost rows grouped by ManifestID. The incremental function is
    ''' used only when bFindAllRelatedManifests is set and a start date is supplied. The default
    ''' Nothing date has Year 1, so it selects the full query even when the flag is True.
    ''' </summary>
    Public Shared Function GetDataAnalysisManifests(ByVal bFindAllRelatedManifests As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal dteStartDate As Date = Nothing) As Dictionary(Of Long, List(Of cls_TMS_ManifestConsignmentCost))

        Try

            Dim dicManifests As New Dictionary(Of Long, List(Of cls_TMS_ManifestConsignmentCost))
            Dim dsData As DataSet
            If bFindAllRelatedManifests And dteStartDate.Year > 1 Then
                dsData = typConnection.dbcConnector.GetDataSet("SELECT * FROM dbo.[GetManifestConsignmentCostUpdatedSince](" & typConnection.dbcConnector.Date2SQL(dteStartDate) & ")")
            Else
                dsData = typConnection.dbcConnector.GetDataSet(GetSQL_GetDataAnalysisManifests(typConnection))
            End If

            Dim typMCData As cls_TMS_ManifestConsignmentCost
            ' A query error is reported and an empty dictionary returned. An empty result returns
            ' an empty dictionary without a report. An exception falls out of the Catch with no
            ' Return, so the caller receives Nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each drwThisData As DataRow In dsData.Tables(0).Rows
                        typMCData = New cls_TMS_ManifestConsignmentCost()
                        typMCData.ID = drwThisData("ID")
                        typMCData.ConsignmentID = drwThisData("ConsignmentID")
                        typMCData.ManifestID = drwThisData("ManifestID")
                        typMCData.Cost = drwThisData("Cost")
                        typMCData.Override = drwThisData("Override")
                        typMCData._SubcontractorCost = drwThisData("SubcontractorCost")
                        typMCData._ConsignmentRevenue = drwThisData("ConsignmentRevenue")
                        typMCData._ConsignmentChargeWeight = drwThisData("ConsignmentChargeWeight")
                        typMCData._Valid = drwThisData("Valid")
                        typMCData._Status = drwThisData("Status")
                        typMCData._AllItemsManifested = drwThisData("AllItemsManifested")
                        typMCData._ConsignmentWeight = drwThisData("ConsignmentWeight")
                        typMCData._ItemsChargeWeight = drwThisData("ItemsChargeWeight")
                        ' ToString turns a DBNull manifest number into an empty string instead of
                        ' failing the assignment.
                        typMCData._ManifestNumber = drwThisData("ManifestNumber").ToString
                        ' The column is read only when the result set has it, so the same loop
                        ' reads both query shapes. Otherwise the field keeps its default.
                        If dsData.Tables(0).Columns.Contains("ConsignmentTotalCosts") Then typMCData._ConsignmentTotalCosts = drwThisData("ConsignmentTotalCosts")

                        ' A list is created the first time a ManifestID appears. Rows keep the
                        ' dataset's order within each manifest's list.
                        If Not dicManifests.ContainsKey(typMCData.ManifestID) Then dicManifests.Add(typMCData.ManifestID, New List(Of cls_TMS_ManifestConsignmentCost))
                        dicManifests(typMCData.ManifestID).Add(typMCData)
                    Next

            End Select

            Return dicManifests

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Builds the full, unfiltered cost query. If building it throws, an EXEC LogCriticalError
    ''' statement naming this method is returned instead, so the caller still gets a statement to
    ''' run.
    ''' </summary>
    Public Shared Function GetSQL_GetDataAnalysisManifests(ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As New StringBuilder("")
        Try
            strSQL.AppendLine("select * from [dbo].[GetManifestConsignmentCost]()")

        Catch ex As Exception
            strSQL = New StringBuilder("EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'")
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return strSQL.ToString
    End Function


#End Region

#Region "Check For Update Depot"

    ''' <summary>
    ''' For every barcode scan log row of the manifest queue, this moves the matching planning
    ''' record to the scanning depot. It may then change the consignment's pickup or delivery depot
    ''' when that depot serves the consignment's sender or receiver area. Updates run through
    ''' ExecSQL outside any transaction, and their results are not checked.
    ''' </summary>
    Private Shared Function CheckForUpdateDepot(ByVal lManifestQueueID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim dsCN As New DataSet
            Dim strSQL As String
            strSQL = clsBarcodeScanLog.GetSQL_BarcodeScanLog(typConnection, "WHERE ManifestQueueID = " & lManifestQueueID)
            Dim dsBSL As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' Only a query error aborts. An empty scan log gives zero rows, so the loop is skipped
            ' and True is returned.
            If typConnection.dbcConnector.DatasetIsEmpty(dsBSL) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            For g = 0 To dsBSL.Tables(0).Rows.Count - 1
                Dim intConsignmentID As Long = 0
                Dim intPlanningID As Long = 0
                Dim typBarcodeScanLog As cls_BarcodeScanLog = clsBarcodeScanLog.Populate_BarcodeScanLog(dsBSL, typConnection, g)

                Dim typDepot As cls_TMS_Depot = clsTMS_Depot.GetTMS_Depot(typBarcodeScanLog.DepotID, typConnection, True)
                If typDepot.VirtualDepot = ManageParameters.enumYesNo.enumYes Then
                    'Do not update the planning to show that the item is in the virtual depot.
                    Continue For
                End If

                ' ManifestID 0 marks a scan that is not tied to a manifest, so the consignment is
                ' found by barcode alone and the first matching row is used.
                If typBarcodeScanLog.ManifestID = 0 Then
                    'We are scanning for something that is planned but is not currently on a manifest
                    strSQL = "SELECT TMS_Consignment.ID AS ConsignmentID "
                    strSQL &= " FROM TMS_Consignment "
                    strSQL &= " INNER JOIN TMS_ConsignmentLine ON TMS_Consignment.ID = TMS_ConsignmentLine.ConsignmentID "
                    strSQL &= " INNER JOIN TMS_CNItemLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID "
                    strSQL &= " WHERE TMS_CNItemLine.Barcode = " & typConnection.dbcConnector.Str2SQL(typBarcodeScanLog.Barcode)
                    dsCN = typConnection.dbcConnector.GetDataSet(strSQL)
                    If typConnection.dbcConnector.DatasetIsEmpty(dsCN) <> TrueFalseErrorType.Error Then
                        If dsCN.Tables(0).Rows.Count = 0 Then
                            Continue For
                        End If
                        intConsignmentID = dsCN.Tables(0).Rows(0)("ConsignmentID")

                        'Check to see if the item was planned for the delivery
                        Dim drwPlanning As DataRow = GetCurrentPlanningRecordDataRow(typBarcodeScanLog.Barcode, typConnection)
                        ' When no current planning row exists, intPlanningID stays 0, and the
                        ' location update below targets ID 0.
                        If drwPlanning IsNot Nothing Then
                            'Update the planning for the records to show the current depot
                            intPlanningID = CLng(drwPlanning("CurrentPlanningID"))

                        End If

                    Else
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    End If
                Else
                    'We are scanning at a manifest
                    Dim drwManLine As DataRow = GetManifestLineDataRow(typBarcodeScanLog.Barcode, typBarcodeScanLog.ManifestID, typConnection)
                    ' A manifest line that is not found leaves both IDs at 0, and the flow reaches
                    ' the skip further down.
                    If drwManLine IsNot Nothing Then
                        intConsignmentID = CLng(drwManLine("ConsignmentID"))
                        intPlanningID = drwManLine("CurrentPlanningID")
                    End If

                End If

                'Update planning to show the current location
                strSQL = "UPDATE TMS_ConsignmentPlanning SET LocationReferenceID = " & typBarcodeScanLog.DepotID & ", LocationReferenceTypeID = " & ManageParameters.clsParam.GetParam("WHERE Param = " & typConnection.dbcConnector.Str2SQL("TRACKING_LOCATION") & " AND NumField1 = 3", typConnection.chlHandler).ID & " WHERE ID = " & intPlanningID
                typConnection.dbcConnector.ExecSQL(strSQL)

                'Find the depot id for the system by looking for the pickup/delivery area on an existing manifest
                strSQL = "SELECT TOP 1 ISNULL(TMS_Manifest.ID, -1) AS ManifestID "
                strSQL &= ", TMS_Consignment.PickupDepotID "
                strSQL &= ", TMS_Consignment.DeliveryDepotID "
                strSQL &= ", TMS_Consignment.SenderAreaID "
                strSQL &= ", TMS_Consignment.ReceiverAreaID "
                strSQL &= " FROM TMS_Consignment "
                strSQL &= " LEFT JOIN TMS_ManifestLine ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID "
                strSQL &= " LEFT JOIN TMS_Manifest ON TMS_ManifestLine.ManifestID = TMS_Manifest.ID AND TMS_Manifest.FromDepotID <> TMS_Manifest.ToDepotID "
                strSQL &= " WHERE TMS_Consignment.ID = " & intConsignmentID & " "
                strSQL &= " ORDER BY ISNULL(TMS_Manifest.ID, -1) DESC "
                dsCN = typConnection.dbcConnector.GetDataSet(strSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dsCN) <> TrueFalseErrorType.Error Then
                    ' No row means intConsignmentID matched nothing, for example 0 when the
                    ' manifest line was not found. Only this scan row is then skipped.
                    If dsCN.Tables(0).Rows.Count = 0 Then
                        Continue For
                    End If

                    With dsCN.Tables(0).Rows(0)
                        'Check to see if we need to update the pickup depot
                        Dim bHasManifestID As Boolean = .Item("ManifestID") <> -1
                        ' The lookup's ID is used as a Boolean: any nonzero ID counts as the depot
                        ' serving the sender area, and 0 leaves the pickup depot unchanged.
                        If Not bHasManifestID And typBarcodeScanLog.DepotID <> .Item("PickupDepotID") Then
                            'Check to see if the depot is servicing the pickup
                            If clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE DepotID = " & typBarcodeScanLog.DepotID & " AND PickupDeliveryAreaID = " & .Item("SenderAreaID"), typConnection).ID Then
                                'Update the pickup depot
                                strSQL = "UPDATE TMS_Consignment SET PickupDepotID = " & typBarcodeScanLog.DepotID & " WHERE ID = " & intConsignmentID
                                typConnection.dbcConnector.ExecSQL(strSQL)
                            End If
                        End If

                        ' Without a manifest, both branches compare against PickupDepotID. For
                        ' example, pickup depot 5 with a scan at depot 8 that serves both areas
                        ' sets both PickupDepotID and DeliveryDepotID to 8. With a manifest, only
                        ' the delivery depot is compared.
                        If (Not bHasManifestID And typBarcodeScanLog.DepotID <> .Item("PickupDepotID")) Or (bHasManifestID And typBarcodeScanLog.DepotID <> .Item("DeliveryDepotID")) Then
                            'Check to see if the depot is servicing the delivery
                            If clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE DepotID = " & typBarcodeScanLog.DepotID & " AND PickupDeliveryAreaID = " & .Item("ReceiverAreaID"), typConnection).ID Then
                                'Update the delivery depot
                                strSQL = "UPDATE TMS_Consignment SET DeliveryDepotID = " & typBarcodeScanLog.DepotID & " WHERE ID = " & intConsignmentID
                                typConnection.dbcConnector.ExecSQL(strSQL)
                            End If
                        End If

                    End With

                Else
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
            Next

            ' Reached after every scan row is processed or skipped. An exception instead falls
            ' through to the final Return False.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return False
    End Function


#End Region

#Region "Check for Next Job SMS After Pickup or Delivery"
    ''' <summary>
    ''' Runs only when the TMS module is installed. A database function picks the next manifest line
    ''' to pick up or deliver, and an SMS log is created for that line's consignment. True is
    ''' returned when no line is found or the module is absent; False is returned only on an
    ''' exception.
    ''' </summary>
    Public Shared Function CheckForNextJobSMSAfterPickupOrDelivery(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try

            If clsModulesInstalled.IsModuleInst(enumICSModules.TMS, typConnection, False) Then
                Dim strSQL As String = ""
                strSQL = "SELECT ID, ManifestID, ConsignmentID FROM TMS_ManifestLine WHERE ID = dbo.GetNextManifestLineIDToPickupDeliver(" & lManifestID.ToString & ") "

                Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(ds) = 0 Then ' object is not null dataset is not empty
                    Dim dtManLine As DataTable = ds.Tables(0)
                    If dtManLine.Rows.Count > 0 Then
                        Dim lConsignmentID_Next As Long = CLng(dtManLine.Rows(0).Item("ConsignmentID"))
                        ' The log is tied to both the next consignment and the current manifest,
                        ' so it refers to the upcoming job on this manifest.
                        clsSendSMS.CreateNextJobSMSLog(typConnection, lConsignmentID_Next, lManifestID, False)
                    End If

                End If

            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

        Return True


    End Function

    ''' <summary>
    ''' Returns the ID of the line with the lowest OrderPosition. It returns 0 when the manifest has
    ''' no lines, on a query error, or when CInt overflows on an ID beyond Integer range, since that
    ''' throws inside the Try. Lines that share the lowest OrderPosition have no tiebreaker, so any
    ''' one of them may be returned.
    ''' </summary>
    Public Shared Function GetManifestFirstLineNumberID(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As Integer
        Dim intLineID As Integer = 0
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT TOP 1 ID FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID
            strSQL &= " ORDER BY OrderPosition ASC "
            Dim dsManLine As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsManLine)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    intLineID = CInt(dsManLine.Tables(0).Rows(0).Item("ID"))

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return intLineID
    End Function

#End Region


End Class
