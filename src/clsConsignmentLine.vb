' Saves, reloads and totals consignment lines, and builds the SQL that keeps each consignment's
' TMS_ConsignmentPlanning tracking rows and TMS_ManifestLine rows in step with those lines.
' SaveConsignmentLines is the main write path. It inserts or updates every line with its item
' details and item lines, and deletes removed lines. Then, based on consolidation, physical status
' and changes to auto pickup or auto delivery, it removes or rebuilds planning rows through the
' GetSQL_ builders. The read path runs GetConsignmentLines, then GetSQL_TMS_ConsignmentLine,
' PopulateLines and Populate_TMS_ConsignmentLine, refilling the consignment's ConsignmentLines and
' DeletedLines arrays. The builders return SQL text instead of running it; when they throw, they
' return an EXEC LogCriticalError call, so the caller's batch records the failure.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsConsignmentLine

    ''' <summary>
    ''' Picks the column expression GetTotalOfLines sums. Values start at 1, and ItemsPallets adds
    ''' Items and Pallets on each row before summing.
    ''' </summary>
    Public Enum TotalType
        ItemsPallets = 1
        Items
        Pallets
        Weight
        Volume
    End Enum

    ''' <summary>
    ''' Chooses the source table in GetSQL_TMS_ConsignmentLine and the columns
    ''' Populate_TMS_ConsignmentLine reads. Template lines are read without the DG weight,
    ''' order-line, unit quantity and cost weight columns.
    ''' </summary>
    Public Enum EnumConsignmentLineTable

        ConsignmentLine = 1
        ConsignmentTemplateLine
    End Enum

    ''' <summary>
    ''' Writes the consignment's lines and then its tracking rows, sending SQL through several
    ''' separate ExecTransaction calls. A False result can therefore follow earlier calls that
    ''' already succeeded. It returns False when ConsignmentLines is Nothing, when any checked batch
    ''' fails, when a manifest blocks an auto pickup or auto delivery change, when the item location
    ''' check fails, or on an exception. typConsignment is changed in place: new lines and their
    ''' item details and item lines receive their IDs and consignment IDs.
    ''' </summary>
    Public Shared Function SaveConsignmentLines(ByVal typConsignment As cls_TMS_Consignment,
                                        ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim iLineCount As Integer
            Dim sCheckSQL As String = ""
            Dim sMsg As String = ""
            Dim blnSuccess As Boolean

            Dim dsExists As DataSet
            Dim blnLinesExist As Boolean
            ' Running totals across every line, unchanged ones included. After the loop they are
            ' copied into typTotalLine, which carries them into GetSQL_InsertInitialPlanning and
            ' GetSQL_CreateDepotRecord.
            Dim dTotalPallets As Decimal
            Dim dTotalCubic As Decimal
            Dim dTotalCubicWeight As Decimal
            Dim dTotalWeight As Decimal
            Dim dTotalItems As Decimal
            Dim dTotalPalletSpaces As Decimal

            ' Stays empty except in the in-transit branch with item lines. An empty list makes
            ' GetSQL_CreateDestinationRecord write one consignment-level destination row with
            ' CNItemLineID 0 instead of one row per item line.
            Dim lstDestinationLineID As New List(Of Long)

            Dim blnRetain As Boolean = False
            Dim lParentID As Long
            Dim clsData As New clsTrackingParams(typConnection)

            ' Nothing means no save at all. An empty array passes this check and goes on to
            ' deletions and planning with zero totals.
            If typConsignment.ConsignmentLines Is Nothing Then
                Return False
            End If

            ' True only when the client preference matches the Yes value. In that case a
            ' consolidated child skips the branch that deletes its planning and manifest rows, and
            ' falls through to the normal planning rebuild.
            blnRetain = clsClientPreferences.GetClientPrefDefaultID("CN_RETAIN_CHILDREN_TRACKING", typConnection) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes)

            ' Run before any line is saved, so it reflects item lines that existed before this
            ' call.
            sCheckSQL = "SELECT TOP 1 ID FROM TMS_CNItemLine WHERE ConsignmentLineID IN(SELECT ID FROM TMS_ConsignmentLine WHERE ConsignmentID = " & typConsignment.ID & ")"

            dsExists = typConnection.dbcConnector.GetDataSet(sCheckSQL)
            ' DatasetIsEmpty returns False when the query found a row. So blnLinesExist becomes
            ' True only if item lines were already stored; an empty result leaves it False, and a
            ' query error ends the save before any line is written.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsExists)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                            typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    blnLinesExist = True
            End Select


            With typConsignment
                ' The consignment ID is stamped on each line before its SQL is built.
                ' GetSQL_Insert_TMS_ConsignmentLine then writes the real ID rather than falling
                ' back to the @ConsignmentID placeholder, which it uses only when ConsignmentID is
                ' 0 or less.
                For iLineCount = 0 To .ConsignmentLines.Length - 1
                    .ConsignmentLines(iLineCount).ConsignmentID = .ID

                    ' A positive ID marks a row that already exists and is updated in place. Zero
                    ' or negative IDs are inserted as new rows.
                    If .ConsignmentLines(iLineCount).ID > 0 Then

                        sSQL = GetSQL_Update_TMS_ConsignmentLine(.ConsignmentLines(iLineCount), typConnection) & vbNewLine
                        blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                    Else
                        sSQL = GetSQL_Insert_TMS_ConsignmentLine(.ConsignmentLines(iLineCount), typConnection) & vbNewLine
                        blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                        If blnSuccess = True Then
                            ' The identity is read straight after the insert. The item details and
                            ' item lines below need the new line ID as their ConsignmentLineID.
                            .ConsignmentLines(iLineCount).ID = typConnection.dbcConnector.Identity
                        End If

                        ' Item details are written only for newly inserted lines, all of one
                        ' line's details in a single batch. Details of lines that already existed
                        ' are not touched here.
                        If blnSuccess = True And .ConsignmentLines(iLineCount).CNItemDetail.Count > 0 Then
                            sSQL = ""
                            For j = 0 To .ConsignmentLines(iLineCount).CNItemDetail.Count - 1
                                .ConsignmentLines(iLineCount).CNItemDetail(j).ConsignmentID = .ID
                                .ConsignmentLines(iLineCount).CNItemDetail(j).ConsignmentLineID = .ConsignmentLines(iLineCount).ID
                                sSQL &= clsTMS_CNItemDetail.GetSQL_Insert_TMS_CNItemDetail(.ConsignmentLines(iLineCount).CNItemDetail(j), typConnection)
                            Next
                            blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                        End If
                    End If

                    ' Item lines are saved for new and existing lines alike, after their
                    ' ConsignmentLineID is refreshed. Any line with item lines sets blnLinesExist,
                    ' so later depot and destination steps work per item line rather than per
                    ' consignment.
                    If blnSuccess = True And .ConsignmentLines(iLineCount).CNItemLines.Count > 0 Then
                        For Each Item In .ConsignmentLines(iLineCount).CNItemLines
                            Item.ConsignmentLineID = .ConsignmentLines(iLineCount).ID
                        Next
                        blnSuccess = clsCNItemLine.SaveCNItemLines(.ConsignmentLines(iLineCount).CNItemLines, .ID, typConnection, typConsignment)
                        blnLinesExist = True
                    End If


                    ' Totals are added before the failure check. They are only used after the loop
                    ' ends, which happens only if every line saved.
                    dTotalCubic += .ConsignmentLines(iLineCount).Cubic
                    dTotalCubicWeight += .ConsignmentLines(iLineCount).CubicWeight
                    dTotalItems += .ConsignmentLines(iLineCount).Items
                    dTotalPallets += .ConsignmentLines(iLineCount).Pallets
                    dTotalPalletSpaces += .ConsignmentLines(iLineCount).PalletSpaces
                    dTotalWeight += .ConsignmentLines(iLineCount).Weight

                    ' The first failing line stops the save. Lines written before it stay written,
                    ' and deletions and planning are not reached.
                    If blnSuccess = False Then
                        Return False
                    End If
                Next
            End With

            ' Removed lines and removed item lines are collected into one batch after all saves.
            ' DeletedLines entries of 0 or less are skipped because they never had a row;
            ' DeletedItemLines entries are passed on without that filter.
            sSQL = ""
            If typConsignment.DeletedLines IsNot Nothing Then
                For iLineCount = 0 To typConsignment.DeletedLines.Length - 1
                    If typConsignment.DeletedLines(iLineCount) > 0 Then
                        sSQL &= GetSQL_Delete_TMS_ConsignmentLine(typConsignment.DeletedLines(iLineCount), typConnection)
                    End If
                Next
            End If

            If typConsignment.DeletedItemLines IsNot Nothing Then
                For iLineCount = 0 To typConsignment.DeletedItemLines.Count - 1
                    sSQL &= clsCNItemLine.GetSQL_Delete_TMS_CNItemLine(typConsignment.DeletedItemLines(iLineCount), typConnection)
                Next
            End If

            If sSQL <> "" Then
                If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                    Return False
                End If
            End If

            ' Three outcomes. A consolidated child without the retain preference loses its
            ' planning and manifest rows. A Pending or Cancelled consignment loses the same rows.
            ' Any other consignment has its planning rebuilt from the totals and flags below.
            If blnRetain = False AndAlso typConsignment.IsConsolidatedChild = YesNoType.Yes Then
                sSQL = "DELETE FROM " & "TMS_ConsignmentPlanning" & " WHERE ConsignmentID = " & typConsignment.ID
                sSQL &= "DELETE FROM " & "TMS_ManifestLine" & " WHERE ConsignmentID = " & typConsignment.ID
                blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                If blnSuccess = False Then
                    Return False
                End If
            ElseIf typConsignment._PhysicalStatusValue = eConsignOperStatus.Pending _
                    OrElse typConsignment._PhysicalStatusValue = eConsignOperStatus.Cancelled Then
                ' Removes every planning row and every manifest line of the consignment in one
                ' batch, whatever their location or item line.
                sSQL = " DELETE FROM " & "TMS_ConsignmentPlanning" & " WHERE ConsignmentID = " & typConsignment.ID & vbNewLine
                sSQL &= " DELETE FROM " & "TMS_ManifestLine" & " WHERE ConsignmentID = " & typConsignment.ID
                blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                ' Only the totals and ConsignmentID are set, so its ID stays 0. That 0 is what
                ' lets GetSQL_InsertInitialPlanning insert a first pickup-stage row when it finds
                ' none.
                Dim typTotalLine As New cls_TMS_ConsignmentLine

                With typTotalLine

                    .ConsignmentID = typConsignment.ID
                    .Cubic = dTotalCubic
                    .CubicWeight = dTotalCubicWeight
                    .Items = dTotalItems
                    .Pallets = dTotalPallets
                    .PalletSpaces = dTotalPalletSpaces
                    .Weight = dTotalWeight

                    ' A consignment without an ID has no stored planning rows, so this whole
                    ' rebuild is skipped for it.
                    If typConsignment.ID > 0 Then

                        ' Changing auto pickup is refused when any manifest line exists; the
                        ' message shows the manifest number returned in sMsg. Otherwise all
                        ' planning and manifest rows are cleared, so the initial planning below
                        ' starts from nothing.
                        If typConsignment._OrigAutoPickup <> typConsignment.AutoPickup Then
                            If IsConsignmentManifested(typConsignment.ID, sMsg, typConnection) Then
                                typConnection.chlHandler.MLMsg_Handler("clsConsignmentLine_1", MsgBoxStyle.Exclamation, New String() {sMsg})
                                Return False
                            End If
                            sSQL = " DELETE FROM " & "TMS_ConsignmentPlanning" & " WHERE ConsignmentID = " & typConsignment.ID & vbNewLine
                            sSQL &= " DELETE FROM " & "TMS_ManifestLine" & " WHERE ConsignmentID = " & typConsignment.ID

                            If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                                Return False
                            End If
                        End If

                        ' Turning auto delivery on is refused when a delivery manifest exists.
                        ' Turning it off deletes the destination rows and reopens the delivery
                        ' depot row, setting OutActualFlag to 0 and the status to Ready.
                        If typConsignment._OrigAutoDelivery <> typConsignment.AutoDelivery Then

                            If typConsignment.AutoDelivery Then

                                If IsManifestedForLocalDelivery(typConsignment.ID, sMsg, typConnection) Then
                                    typConnection.chlHandler.MLMsg_Handler("clsConsignmentLine_2", MsgBoxStyle.Exclamation, New String() {sMsg})
                                    Return False
                                End If
                            Else
                                sSQL = "DELETE FROM " & "TMS_ConsignmentPlanning" & " WHERE ConsignmentID = " & typConsignment.ID
                                sSQL &= " AND LocationReferenceTypeID = " & clsData.DestinationLocationID & vbNewLine

                                sSQL &= "UPDATE TMS_ConsignmentPlanning "
                                sSQL &= " SET OutActualFlag = 0"
                                sSQL &= " , StatusID = " & clsData.ReadyStatusID & vbNewLine
                                sSQL &= "WHERE ConsignmentID = " & typConsignment.ID
                                sSQL &= " AND LocationReferenceTypeID = " & clsData.DepotLocationID
                                sSQL &= " AND LocationReferenceID = " & typConsignment.DeliveryDepotID

                                If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                                    Return False
                                End If
                            End If
                        End If

                        ' Initial planning SQL and, for auto pickup, the Pickup-to-Entered
                        ' retyping run in one batch. The retyping is appended after the initial
                        ' planning, so it also covers Pickup rows that batch updates. An empty
                        ' string means no row was found and none was needed, so nothing is sent.
                        sSQL = clsConsignmentLine.GetSQL_InsertInitialPlanning(typConsignment, typTotalLine, typConnection)
                        If typConsignment.AutoPickup = 1 Then
                            sSQL &= clsConsignmentLine.GetSQL_ChangePickupToEntered(typConsignment.ID, typConnection)
                        End If

                        If sSQL <> "" Then
                            If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                                Return False
                            End If
                        End If
                    End If

                End With

                sSQL = ""
                ' Item location checks use the consolidated parent's ID when there is one, so a
                ' child is checked against the parent's item lines.
                lParentID = typConsignment.ID

                If typConsignment.ConsolidatedParentID > 0 Then lParentID = typConsignment.ConsolidatedParentID

                ' Status work runs only when PhysicalStatusID differs from the value loaded with
                ' the consignment. A save without a status change takes the Else branch instead.
                If typConsignment._OrigPhysicalStatusID <> typConsignment.PhysicalStatusID Then

                    Select Case typConsignment._PhysicalStatusValue
                        ' Confirmed creates or moves the depot row at the pickup depot.
                        ' blnLinesExist is passed as the split flag, so a consignment with item
                        ' lines has that row divided per item line.
                        Case eConsignOperStatus.Confirmed

                            sSQL = GetSQL_CreateDepotRecord(typConsignment, typTotalLine, typConnection, blnLinesExist)

                            blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                            If blnSuccess = False Then
                                Return False
                            End If

                        Case eConsignOperStatus.InTransitFull, eConsignOperStatus.InTransitPartial

                            ' With item lines, every item must already be at the delivery depot,
                            ' either as warehouse depot or as destination. If neither check
                            ' passes, a RAISERROR with severity 16 is sent so the message from the
                            ' message handler is raised through the connector, and the save
                            ' returns False.
                            If blnLinesExist Then

                                If clsCNItemLine.CheckAllItemsAtLocation(lParentID, e_LocationReferenceType.Warehouse_Depot, typConsignment.DeliveryDepotID, typConnection) = False _
                                AndAlso clsCNItemLine.CheckAllItemsAtLocation(lParentID, e_LocationReferenceType.Destination, typConsignment.DeliveryDepotID, typConnection) = False Then
                                    sSQL = "RAISERROR (" & typConnection.dbcConnector.Str2SQL(typConnection.chlHandler.GetMLMessage("clsConsignmentLine_3")) & ", 16, 1, N'')"
                                    typConnection.dbcConnector.ExecTransaction(sSQL)
                                    Return False
                                End If

                                ' Every item line of the consignment, as saved above, gets its
                                ' destination row.
                                dsExists = typConnection.dbcConnector.GetDataSet("SELECT ID FROM TMS_CNItemLine WHERE ConsignmentLineID IN(SELECT ID FROM TMS_ConsignmentLine WHERE ConsignmentID = @ConsignmentID)", New Hashtable From {{"@ConsignmentID", typConsignment.ID}})
                                ' Every returned ID goes into the list. If no item line is found
                                ' the list stays empty and a consignment-level destination row is
                                ' written instead.
                                For Each drrItemLine As DataRow In dsExists.Tables(0).Rows
                                    lstDestinationLineID.Add(drrItemLine("ID"))
                                Next

                                sSQL = GetSQL_CreateDestinationRecord(typConsignment, lstDestinationLineID, typConnection)

                                blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                                If blnSuccess = False Then
                                    Return False
                                End If

                            Else
                                ' No item lines exist, so the empty list yields one destination
                                ' row with CNItemLineID 0, and only CNItemLineID 0 rows are
                                ' closed.
                                sSQL = GetSQL_CreateDestinationRecord(typConsignment, lstDestinationLineID, typConnection)

                                blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                                If blnSuccess = False Then
                                    Return False
                                End If
                            End If

                    End Select

                Else
                    ' Status unchanged: a confirmed auto-pickup consignment has its ArrivalBay
                    ' rows moved to the current pickup depot, so an edited PickupDepotID reaches
                    ' the tracking rows. Both conditions are evaluated because the operator is
                    ' And.
                    If typConsignment.AutoPickup = 1 _
                        And typConsignment.PhysicalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Confirmed) Then
                        sSQL = GetSQL_UpdateDepotRecord(typConsignment, typConnection)
                        blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If blnSuccess = False Then
                            Return False
                        End If
                    End If
                End If

                ' After an auto pickup change the planning rows were rebuilt at consignment level.
                ' When item lines exist, those rows are split per item line and then the
                ' CNItemLineID 0 rows are removed.
                If typConsignment.ID > 0 And typConsignment.AutoPickup <> typConsignment._OrigAutoPickup Then

                    If blnLinesExist Then
                        sSQL = clsConsignmentPlanning.GetSQL_SplitInsertPlanning(typConsignment.ID, typConnection) & vbNewLine
                        sSQL &= " DELETE FROM " & "TMS_ConsignmentPlanning" & " WHERE ConsignmentID = " & typConsignment.ID & " AND CNItemLineID = 0 "
                        blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If blnSuccess = False Then
                            Return False
                        End If
                    End If

                End If
            End If

            ' Reached after every batch whose result is checked has succeeded.
            Return True
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds an unsaved first tracking row for the consignment at its pickup depot, marked as
    ''' arrived. Location type: Entered when AutoPickup is 1, otherwise ArrivalBay when the freight
    ''' type has the ArrivalCreated flag, otherwise Pickup. Status: Completed for AccountingOnly,
    ''' otherwise ArrivalBayPending for ArrivalCreated freight, otherwise the pickup status. For
    ''' example, auto pickup with ArrivalCreated freight gives location Entered with status
    ''' ArrivalBayPending. On an exception the partly filled record is still returned.
    ''' </summary>
    Public Shared Function PopulatePlanningRecord(ByVal typConsignmentLine As cls_TMS_ConsignmentLine,
                                                  ByVal typConsignment As cls_TMS_Consignment,
                                                  ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentPlanning
        PopulatePlanningRecord = New cls_TMS_ConsignmentPlanning

        Dim clsData As New clsTrackingParams(typConnection)

        Try
            With PopulatePlanningRecord

                .ConsignmentID = typConsignment.ID
                .InActualFlag = YesNoType.Yes

                If typConsignment.AutoPickup = 1 Then
                    .LocationReferenceTypeID = clsData.EnteredLocationID
                ElseIf clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ManageParameters.ParamFlag.ArrivalCreated, typConsignment.FreightTypeID) Then
                    .LocationReferenceTypeID = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.ArrivalBay)
                Else
                    .LocationReferenceTypeID = clsData.PickupLocationID
                End If

                .LocationReferenceID = typConsignment.PickupDepotID

                If typConsignment.PhysicalStatusID = clsConsignmentStatusVar.StatusID_AccountingOnly Then
                    .StatusID = clsData.CompletedStatusID
                ElseIf clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ManageParameters.ParamFlag.ArrivalCreated, typConsignment.FreightTypeID) Then
                    .StatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eDepotTrackingStatus.ArrivalBayPending)
                Else
                    .StatusID = clsData.PickupStatusID
                End If

            End With
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns SQL that brings the consignment's first-stage tracking rows into line with its
    ''' pickup depot, auto pickup flag, freight type and container lines. The existing rows are read
    ''' first. A read error returns a LogCriticalError call. No rows returns one insert, but only
    ''' when the passed line's ID is 0, and otherwise an empty string. Existing rows give one update
    ''' or insert statement per row, separated by new lines.
    ''' </summary>
    Public Shared Function GetSQL_InsertInitialPlanning(ByVal typConsignment As cls_TMS_Consignment,
                                                        ByVal typConsignmentLine As cls_TMS_ConsignmentLine,
                                                        ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            Dim sPlanningSQL As String
            Dim dsPlanning As DataSet
            Dim errValue As TrueFalseErrorType
            Dim iTrackingCount As Integer
            Dim typPlanning As cls_TMS_ConsignmentPlanning
            Dim sWhere As String = ""
            Dim lstPlanning As New List(Of cls_TMS_ConsignmentPlanning)

            If typConsignment.ContainerLines.Count > 0 Then
                sWhere = "INNER JOIN (SELECT MIN(ID) AS ID, CNItemLineID FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & typConsignment.ID & " GROUP BY CNItemLineID) AS MinItemLine ON MinItemLine.ID = TMS_ConsignmentPlanning.ID "
            Else
                ' Without container lines, only rows at the Pickup, Entered or OffSite location
                ' types count as first-stage rows. This filter uses the passed line's
                ' ConsignmentID, which SaveConsignmentLines sets to the consignment's ID.
                sWhere = " WHERE ConsignmentID = " & typConsignmentLine.ConsignmentID & " AND LocationReferenceTypeID IN("
                sWhere &= clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Pickup)
                sWhere &= ", " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Entered)
                sWhere &= ", " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.OffSite)
                sWhere &= ")"
            End If

            sPlanningSQL = clsConsignmentPlanning.GetSQL_TMS_ConsignmentPlanning(sWhere, typConnection)

            dsPlanning = typConnection.dbcConnector.GetDataSet(sPlanningSQL)
            errValue = typConnection.dbcConnector.DatasetIsEmpty(dsPlanning)

            Select Case errValue

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                            typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
                ' No first-stage row exists yet, so a fresh one from PopulatePlanningRecord is
                ' inserted. This happens only for a line ID of 0, as with the totals line from
                ' SaveConsignmentLines.
                Case TrueFalseErrorType.True
                    If typConsignmentLine.ID = 0 Then
                        typPlanning = PopulatePlanningRecord(typConsignmentLine, typConsignment, typConnection)
                        sSQL = clsConsignmentPlanning.GetSQL_Insert_TMS_ConsignmentPlanning(typPlanning, typConnection)
                    End If

                Case TrueFalseErrorType.False

                    For iTrackingCount = 0 To dsPlanning.Tables(0).Rows.Count - 1
                        typPlanning = clsConsignmentPlanning.Populate_TMS_ConsignmentPlanning(dsPlanning, typConnection, iTrackingCount)
                        lstPlanning.Add(typPlanning)
                    Next

                    If typConsignment.ContainerLines.Count > 0 Then

                        ' Each container line reuses the row already stored for its CNItemLineID,
                        ' or gets a new row tagged with that CNItemLineID. New rows have ID 0 and
                        ' are inserted further down.
                        For Each typContainer In typConsignment.ContainerLines
                            typPlanning = lstPlanning.FirstOrDefault(Function(typPlan) typPlan.CNItemLineID = typContainer.CNItemLineID)
                            If typPlanning Is Nothing Then
                                typPlanning = PopulatePlanningRecord(typConsignmentLine, typConsignment, typConnection)
                                typPlanning.CNItemLineID = typContainer.CNItemLineID
                            End If

                            ' For ArrivalCreated freight, a container leaving by FreightExit is
                            ' moved to OffSite, and any other container to ArrivalBay. Cancelled,
                            ' Completed and the other location's pending status are reset to the
                            ' chosen location's pending status; all other statuses are kept. For
                            ' example, an ArrivalBayPending row for a FreightExit container
                            ' becomes OffSite with OffsitePending.
                            If clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ManageParameters.ParamFlag.ArrivalCreated, typConsignment.FreightTypeID) Then
                                If typContainer.PickupOffsiteTypeID = clsParamVar.GetID(typConnection, "OFFSITE_TYPE", eOffsiteType.FreightExit) Then
                                    typPlanning.LocationReferenceTypeID = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.OffSite)
                                    Select Case clsParamVar.GetEnum(typConnection, "TRACKING_STATUS", typPlanning.StatusID)
                                        Case eDepotTrackingStatus.Cancelled, eDepotTrackingStatus.Completed, eDepotTrackingStatus.ArrivalBayPending
                                            typPlanning.StatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eDepotTrackingStatus.OffsitePending)
                                    End Select
                                Else
                                    typPlanning.LocationReferenceTypeID = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.ArrivalBay)
                                    Select Case clsParamVar.GetEnum(typConnection, "TRACKING_STATUS", typPlanning.StatusID)
                                        Case eDepotTrackingStatus.Cancelled, eDepotTrackingStatus.Completed, eDepotTrackingStatus.OffsitePending
                                            typPlanning.StatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eDepotTrackingStatus.ArrivalBayPending)
                                    End Select
                                End If
                            Else
                                ' AutoPickup is tested as a Boolean here, so any nonzero value
                                ' selects Entered. The other tests in this file compare it with 1.
                                If typConsignment.AutoPickup Then
                                    typPlanning.LocationReferenceTypeID = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Entered)
                                Else
                                    typPlanning.LocationReferenceTypeID = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Pickup)
                                End If
                            End If

                            ' Every container row follows the consignment's current pickup depot,
                            ' including rows that keep their status.
                            typPlanning.LocationReferenceID = typConsignment.PickupDepotID

                            If typPlanning.ID = 0 Then
                                sSQL &= clsConsignmentPlanning.GetSQL_Insert_TMS_ConsignmentPlanning(typPlanning, typConnection) & vbNewLine
                            Else
                                sSQL &= clsConsignmentPlanning.GetSQL_Update_TMS_ConsignmentPlanning(typPlanning, typConnection, True) & vbNewLine
                            End If
                        Next
                    Else
                        ' Without containers, each existing first-stage row is moved to the
                        ' current pickup depot. ArrivalBayPending is changed to OffsitePending,
                        ' OffsitePending stays as it is, and other statuses are left unchanged.
                        For Each typPlanning In lstPlanning
                            typPlanning.LocationReferenceID = typConsignment.PickupDepotID

                            Select Case clsParamVar.GetEnum(typConnection, "TRACKING_STATUS", typPlanning.StatusID)
                                Case eDepotTrackingStatus.OffsitePending, eDepotTrackingStatus.ArrivalBayPending
                                    typPlanning.StatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eDepotTrackingStatus.OffsitePending)
                            End Select

                            sSQL &= clsConsignmentPlanning.GetSQL_Update_TMS_ConsignmentPlanning(typPlanning, typConnection, True) & vbNewLine
                        Next
                    End If

            End Select

            Return sSQL
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
            Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
        End Try
    End Function


    ''' <summary>
    ''' Returns three statements that read AutoPickup from the stored TMS_Consignment row when they
    ''' run, not from an object in memory. The first inserts the pickup-stage row: Entered, departed
    ''' and Completed for auto pickup, otherwise Pickup, not departed and the pickup status. The
    ''' second inserts a Ready depot row at the pickup depot, and the third sets the status to
    ''' Confirmed; both apply only when AutoPickup is 1. An unknown consignment ID makes every
    ''' SELECT return no rows, so nothing changes.
    ''' </summary>
    Public Shared Function GetSQL_CreateTrackingRecord(ByVal lConsignmentID As Long,
                                                                   ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Dim clsData As New clsTrackingParams(typConnection)

        Try

            sSQL = "INSERT INTO"

            sSQL &= " TMS_ConsignmentPlanning(ConsignmentID"
            sSQL &= ", InActualFlag "
            sSQL &= ", OutActualFlag "
            sSQL &= ", LocationReferenceTypeID "
            sSQL &= ", LocationReferenceID "
            sSQL &= ", LastMovementDate "
            sSQL &= ", StatusID) " & vbNewLine

            sSQL &= " SELECT " & vbNewLine
            sSQL &= " " & lConsignmentID & " AS ConsignmentID " & vbNewLine
            sSQL &= " , 1 AS InActualFlag " & vbNewLine

            sSQL &= " , CASE WHEN TMS_Consignment.AutoPickup = 1 THEN 1 ELSE 0 END AS OutActualFlag " & vbNewLine

            sSQL &= " , CASE WHEN TMS_Consignment.AutoPickup = 1 THEN " & clsData.EnteredLocationID
            sSQL &= " ELSE " & clsData.PickupLocationID
            sSQL &= " END AS LocationReferenceTypeID " & vbNewLine

            sSQL &= " , PickupDepotID AS LocationReferenceID " & vbNewLine
            ' Today carries only the date, so LastMovementDate has no time of day here, unlike the
            ' GetDate() used for destination rows.
            sSQL &= " , " & typConnection.dbcConnector.Date2SQL(Today) & " AS LastMovementDate " & vbNewLine

            sSQL &= " , CASE WHEN TMS_Consignment.AutoPickup = 1 THEN " & clsData.CompletedStatusID
            sSQL &= " ELSE " & clsData.PickupStatusID
            sSQL &= " END AS StatusID " & vbNewLine

            sSQL &= " FROM TMS_Consignment " & vbNewLine
            sSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID & vbNewLine

            sSQL &= "INSERT INTO"

            sSQL &= " TMS_ConsignmentPlanning(ConsignmentID"
            sSQL &= ", InActualFlag "
            sSQL &= ", OutActualFlag "
            sSQL &= ", LocationReferenceTypeID "
            sSQL &= ", LocationReferenceID "
            sSQL &= ", LastMovementDate "
            sSQL &= ", StatusID) " & vbNewLine

            sSQL &= " SELECT " & vbNewLine
            sSQL &= " " & lConsignmentID & " AS ConsignmentID " & vbNewLine
            sSQL &= " , 1 AS InActualFlag " & vbNewLine
            sSQL &= " , 0 AS OutActualFlag " & vbNewLine


            sSQL &= " , " & clsData.DepotLocationID & " AS LocationReferenceTypeID " & vbNewLine

            sSQL &= " , PickupDepotID AS LocationReferenceID " & vbNewLine
            sSQL &= " , " & typConnection.dbcConnector.Date2SQL(Today) & " AS LastMovementDate " & vbNewLine
            sSQL &= " , " & clsData.ReadyStatusID & " AS StatusID " & vbNewLine

            sSQL &= " FROM TMS_Consignment " & vbNewLine
            sSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID
            ' This filter makes the depot insert, and the status update below, do nothing for
            ' consignments without auto pickup.
            sSQL &= " AND TMS_Consignment.AutoPickup = 1 " & vbNewLine

            sSQL &= " UPDATE TMS_Consignment " & vbNewLine
            sSQL &= "     SET PhysicalStatusID = " & clsConsignmentStatusVar.StatusID_Confirmed & vbNewLine
            sSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID
            sSQL &= " AND TMS_Consignment.AutoPickup = 1 " & vbNewLine

        Catch Exception As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Retypes this consignment's Pickup rows as Entered, leaving status, flags and depot
    ''' unchanged. SaveConsignmentLines appends it to the initial planning batch when AutoPickup is
    ''' 1.
    ''' </summary>
    Private Shared Function GetSQL_ChangePickupToEntered(ByVal lConsignmentID As Long,
                                                         ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Dim clsData As New clsTrackingParams(typConnection)

        Try


            sSQL = " UPDATE TMS_ConsignmentPlanning "
            sSQL &= " SET LocationReferenceTypeID = " & clsData.EnteredLocationID
            sSQL &= " WHERE LocationReferenceTypeID = " & clsData.PickupLocationID
            sSQL &= " AND ConsignmentID = " & lConsignmentID
        Catch Exception As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Private Shared Function GetSQL_CreateDepotRecord(ByVal typConsignment As cls_TMS_Consignment,
                                                     ByVal typConsignmentLine As cls_TMS_ConsignmentLine,
                                                     ByVal typConnection As clsConnectionVars,
                                                     ByVal bIsSplit As Boolean) As String
        Dim sSQL As String = ""
        Dim clsData As New clsTrackingParams(typConnection)

        Try
            Dim typPlanning As New cls_TMS_ConsignmentPlanning

            With typPlanning

                .ConsignmentID = typConsignment.ID

                If typConsignment.ID = 0 Then
                    ._SQL_ConsignmentID = "@ConsignmentID"
                End If
                .InActualFlag = YesNoType.Yes

                .LocationReferenceTypeID = clsData.DepotLocationID
                .LocationReferenceID = typConsignment.PickupDepotID
                .StatusID = clsData.ReadyStatusID

                sSQL = " IF NOT EXISTS(SELECT ID FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & typConsignment.ID
                sSQL &= " AND LocationReferenceTypeID = " & clsData.DepotLocationID
                sSQL &= " ) " & vbNewLine
                sSQL &= " BEGIN " & vbNewLine
                sSQL &= clsConsignmentPlanning.GetSQL_Insert_TMS_ConsignmentPlanning(typPlanning, typConnection)

                ' Splitting happens inside the insert branch, so it runs only when the depot row
                ' is new. The new consignment-level row is divided per item line, and then the
                ' CNItemLineID 0 depot row at this depot is deleted. When auto pickup also
                ' changed, SaveConsignmentLines does the split for all rows afterwards instead.
                If bIsSplit = True And typConsignment.AutoPickup = typConsignment._OrigAutoPickup Then
                    sSQL &= clsConsignmentPlanning.GetSQL_SplitInsertPlanning(typConsignment.ID, typConnection, clsData.DepotLocationID, typConsignment.PickupDepotID) & vbNewLine
                    sSQL &= " DELETE FROM " & "TMS_ConsignmentPlanning" & " WHERE ConsignmentID = " & typConsignment.ID & " AND CNItemLineID = 0 "
                    sSQL &= " AND LocationReferenceTypeID = " & clsData.DepotLocationID
                    sSQL &= " AND LocationReferenceID = " & typConsignment.PickupDepotID
                End If

                sSQL &= " END " & vbNewLine & vbNewLine

                sSQL &= " ELSE"
                sSQL &= " BEGIN " & vbNewLine
                sSQL &= " UPDATE TMS_ConsignmentPlanning SET LocationReferenceID = " & typConsignment.PickupDepotID
                sSQL &= " WHERE ID = (SELECT TOP 1 ID FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & typConsignment.ID
                sSQL &= " AND LocationReferenceTypeID = " & clsData.DepotLocationID
                sSQL &= " ORDER BY ID) " & vbNewLine
                sSQL &= " END " & vbNewLine & vbNewLine

                ' Runs after either branch. Every Entered row of the consignment is closed, so an
                ' auto-pickup consignment shows its entry stage as finished once it reaches the
                ' depot.
                sSQL &= " UPDATE TMS_ConsignmentPlanning SET "
                sSQL &= "  OutActualFlag = " & YesNoType.Yes
                sSQL &= ", OutProposedFlag = 0 "
                sSQL &= ", StatusID = " & clsData.CompletedStatusID & vbNewLine
                sSQL &= " WHERE  "
                If typConsignment.ID > 0 Then
                    sSQL &= " ConsignmentID = " & typConsignment.ID
                Else
                    sSQL &= " ConsignmentID = @ConsignmentID "
                End If
                sSQL &= " AND LocationReferenceTypeID = " & clsData.EnteredLocationID & vbNewLine

            End With
        Catch Exception As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_UpdateDepotRecord(ByVal typConsignment As cls_TMS_Consignment,
                                                   ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = "UPDATE TMS_ConsignmentPlanning SET LocationReferenceID =" & typConsignment.PickupDepotID
            sSQL &= " From TMS_ConsignmentPlanning"
            sSQL &= " INNER JOIN ("
            sSQL &= " SELECT MIN(ID) AS ID, CNItemLineID"
            sSQL &= " From TMS_ConsignmentPlanning"
            sSQL &= " WHERE ConsignmentID = " & typConsignment.ID
            sSQL &= " And LocationReferenceTypeID =" & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.ArrivalBay)
            sSQL &= " GROUP BY CNItemLineID"
            sSQL &= " ) AS Lines ON Lines.ID = TMS_ConsignmentPlanning.ID"
        Catch Exception As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns an insert of Completed destination rows at the delivery depot, followed by an update
    ''' that closes the consignment's other rows. With a list of item line IDs, one destination row
    ''' is made per listed item line that lacks one. With an empty list, one consignment-level row
    ''' with CNItemLineID 0 is made if none exists. Either way the insert selects from an existing
    ''' table, so an unknown ID inserts nothing.
    ''' </summary>
    Public Shared Function GetSQL_CreateDestinationRecord(ByVal typConsignment As cls_TMS_Consignment,
                                                         ByVal lstCNItemLineID As List(Of Long),
                                                         ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim clsData As New clsTrackingParams(typConnection)

        Try

            sSQL = " INSERT INTO [TMS_ConsignmentPlanning] ( "
            sSQL &= "  [ConsignmentID] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [LocationReferenceTypeID] "
            sSQL &= ", [LocationReferenceID] "
            sSQL &= ", [InProposedFlag] "
            sSQL &= ", [OutProposedFlag] "
            sSQL &= ", [InActualFlag] "
            sSQL &= ", [OutActualFlag] "
            sSQL &= ", [LastMovementDate] "
            sSQL &= ", [CNItemLineID] "
            sSQL &= ", [ActualArrivalTime] "
            sSQL &= " ) " & vbNewLine


            sSQL &= "SELECT "
            sSQL &= "  " & typConsignment.ID
            sSQL &= ", " & clsData.CompletedStatusID
            sSQL &= ", " & clsData.DestinationLocationID
            sSQL &= ", " & typConsignment.DeliveryDepotID
            sSQL &= ", 0 AS InProposedFlag "
            sSQL &= ", 0 AS OutProposedFlag "

            sSQL &= ", " & YesNoType.Yes & " AS InActualFlag "
            sSQL &= ", 0 AS OutActualFlag "

            ' GetDate() stamps the database server's current date and time, while other rows in
            ' this file get the client's date only.
            sSQL &= ", GetDate() AS LastMovementDate "


            If lstCNItemLineID.Count > 0 Then
                sSQL &= ", TMS_CNItemLine.ID AS CNItemLineID "
            Else
                sSQL &= ", 0 AS CNItemLineID"
            End If

            sSQL &= ", NULL AS ActualArrivalTime " & vbNewLine

            If lstCNItemLineID.Count > 0 Then
                sSQL &= " FROM TMS_CNItemLine " & vbNewLine
                sSQL &= " WHERE ID  IN (" & String.Join(",", lstCNItemLineID) & ") "
                sSQL &= " AND ID NOT IN(SELECT CNItemLineID FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & typConsignment.ID
                sSQL &= " AND CNItemLineID IN(" & String.Join(",", lstCNItemLineID) & ") " & vbNewLine
            Else
                sSQL &= " FROM TMS_Consignment"
                sSQL &= " WHERE ID = " & typConsignment.ID
                sSQL &= " AND ID NOT IN(SELECT ConsignmentID FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & typConsignment.ID
                sSQL &= " AND CNItemLineID = 0 " & vbNewLine
            End If
            sSQL &= " AND LocationReferenceTypeID = " & clsData.DestinationLocationID
            sSQL &= " AND LocationReferenceID = " & typConsignment.DeliveryDepotID
            sSQL &= " ) " & vbNewLine


            ' Closes every non-destination row of the affected item lines, or of the
            ' consignment-level rows when the list is empty, by marking them departed and
            ' Completed. The freight is then shown as delivered.
            sSQL &= " UPDATE TMS_ConsignmentPlanning SET "
            sSQL &= "  OutActualFlag = " & YesNoType.Yes
            sSQL &= ", OutProposedFlag = 0 "
            sSQL &= ", StatusID = " & clsData.CompletedStatusID
            sSQL &= " WHERE ConsignmentID = " & typConsignment.ID
            sSQL &= " AND LocationReferenceTypeID <> " & clsData.DestinationLocationID

            If lstCNItemLineID.Count > 0 Then
                sSQL &= " AND CNItemLineID IN(" & String.Join(",", lstCNItemLineID) & ") "
            Else
                sSQL &= " AND CNItemLineID = 0 "
            End If
        Catch Exception As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Rebuilds both arrays from the view, so earlier contents are dropped. A row with blank
    ''' Reference, Description and CommodityCode is treated as removed: its ID goes into
    ''' DeletedLines for SaveConsignmentLines to delete. Every other row becomes a line object, and
    ''' split consignments also load its item lines. An empty view returns True with both arrays
    ''' empty and skips SetLineQuoteValues.
    ''' </summary>
    Public Shared Function PopulateLines(ByVal dtvLines As DataView,
                              ByVal typTMS_Consignment As cls_TMS_Consignment,
                              ByVal typConnection As clsConnectionVars,
                              Optional ByVal eTableType As clsConsignmentLine.EnumConsignmentLineTable = clsConsignmentLine.EnumConsignmentLineTable.ConsignmentLine,
                              Optional ByVal bDoNotPopulateItems As Boolean = False) As Boolean
        Dim iLineCount As Integer
        Try
            typTMS_Consignment.ConsignmentLines = {}
            typTMS_Consignment.DeletedLines = {}

            If dtvLines.Count = 0 Then
                Return True
            End If

            For iLineCount = 0 To dtvLines.Count - 1
                With dtvLines(iLineCount)

                    If Trim(.Item("Reference").ToString) = "" And Trim(.Item("Description").ToString) = "" _
                    And Trim(.Item("CommodityCode").ToString) = "" Then
                        ' ReDim Preserve with the old length as the new upper bound adds exactly
                        ' one slot. For example, length 2 becomes length 3, and the ID is written
                        ' at index 2.
                        ReDim Preserve typTMS_Consignment.DeletedLines(typTMS_Consignment.DeletedLines.Length)
                        ' A blank row that was never saved would carry an ID of 0 or less, which
                        ' SaveConsignmentLines skips when building deletes.
                        typTMS_Consignment.DeletedLines(typTMS_Consignment.DeletedLines.Length - 1) = .Item("ID")
                    Else
                        ReDim Preserve typTMS_Consignment.ConsignmentLines(typTMS_Consignment.ConsignmentLines.Length)
                        typTMS_Consignment.ConsignmentLines(typTMS_Consignment.ConsignmentLines.Length - 1) = Populate_TMS_ConsignmentLine(dtvLines, typConnection, iLineCount, eTableType)

                        If typTMS_Consignment._IsSplit = True And Not bDoNotPopulateItems Then
                            ' The whole view is passed along with the newly added line. A failure
                            ' returns False with the arrays only partly rebuilt and
                            ' SetLineQuoteValues not called.
                            If clsCNItemLine.PopulateItemLines(typTMS_Consignment.ConsignmentLines(typTMS_Consignment.ConsignmentLines.Length - 1), dtvLines, typConnection) = False Then
                                Return False
                            End If
                        End If
                    End If
                End With
            Next
            typTMS_Consignment.SetLineQuoteValues()
            Return True
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row iRow of the view into a new line object. A missing view or table reports the
    ''' connector's last error and returns a blank line. An iRow past the end returns a blank line
    ''' without any report. Columns read through ToString or Val accept DBNull, while other cells
    ''' are assigned directly. On an exception, the fields set before it are kept and the error is
    ''' reported.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentLine(ByVal dtvLines As DataView,
                                 ByVal typConnection As clsConnectionVars,
                                 Optional ByVal iRow As Integer = 0,
                                 Optional ByVal eTableType As clsConsignmentLine.EnumConsignmentLineTable = clsConsignmentLine.EnumConsignmentLineTable.ConsignmentLine) _
                                 As cls_TMS_ConsignmentLine
        Dim drvLine As DataRowView

        Populate_TMS_ConsignmentLine = New cls_TMS_ConsignmentLine

        Try
            With Populate_TMS_ConsignmentLine

                If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ElseIf iRow <= dtvLines.Count - 1 Then
                    drvLine = dtvLines.Item(iRow)

                    .ID = drvLine.Item("ID")
                    .ConsignmentID = drvLine.Item("ConsignmentID")
                    .LineNumber = drvLine.Item("LineNumber").ToString
                    .Reference = drvLine.Item("Reference").ToString
                    .ProductID = drvLine.Item("ProductID")
                    .Description = drvLine.Item("Description").ToString

                    .CommodityID = drvLine.Item("CommodityID")
                    ._CommodityCode = drvLine.Item("CommodityCode").ToString
                    ._CommodityDescription = drvLine.Item("CommodityDesc").ToString

                    .Items = drvLine.Item("Items")
                    .Pallets = drvLine.Item("Pallets")

                    .PalletTypeID = drvLine.Item("PalletTypeID")
                    .PalletSpaces = drvLine.Item("PalletSpaces")
                    .Weight = drvLine.Item("Weight")
                    .Width = drvLine.Item("Width")
                    .Length = drvLine.Item("Length")
                    .Height = drvLine.Item("Height")
                    .Cubic = drvLine.Item("Cubic")
                    .CubicWeight = drvLine.Item("CubicWeight")

                    .StartAmount = drvLine.Item("StartAmount")
                    .EndAmount = drvLine.Item("EndAmount")
                    .NetAmount = drvLine.Item("NetAmount")
                    .Density = drvLine.Item("Density")
                    .ChargeQuantity = drvLine.Item("ChargeQuantity")
                    .ChargingMethodID = drvLine.Item("ChargingMethodID")
                    .ChargeRate = drvLine.Item("ChargeRate")
                    .ChargeFixedAmt = drvLine.Item("ChargeFixedAmt")
                    .MinChargeAmt = drvLine.Item("MinChargeAmt")

                    .TaxID = drvLine.Item("TaxID")
                    .LineTax = drvLine.Item("LineTax")
                    .LineTotal = drvLine.Item("LineTotal")

                    .Comment = drvLine.Item("Comment").ToString


                    ' Template rows are selected without the DG weight columns, so reading them
                    ' would fail; the same applies to the order-line block below.
                    If eTableType = clsConsignmentLine.EnumConsignmentLineTable.ConsignmentLine Then
                        .DGWeightValue = drvLine.Item("DGWeightValue")
                        .DGWeightType = drvLine.Item("DGWeightType")
                    End If

                    .DGClassID = drvLine.Item("DGClassID")
                    .DGSubClassID = drvLine.Item("DGSubClassID")
                    .DGUNIDNumber = drvLine.Item("DGUNIDNumber").ToString
                    .DGShippingDesc = drvLine.Item("DGShippingDesc").ToString
                    .DGPackGroupID = drvLine.Item("DGPackGroupID")
                    .DGPackTypeDesc = drvLine.Item("DGPackTypeDesc").ToString
                    .DGNumberOfPacks = drvLine.Item("DGNumberOfPacks")
                    .DGQty = drvLine.Item("DGQty")
                    .DG_UOMID = drvLine.Item("DG_UOMID")

                    .FreightTypeID = drvLine.Item("FreightTypeID")

                    .DGFreightFlag = drvLine.Item("DGFreightFlag")

                    ' Appended onto the builders the new object already holds, so the database
                    ' text follows whatever those builders start with.
                    .CommodityDetailDesc.Append(drvLine.Item("CommodityDetailDesc").ToString)
                    .CalcDescription.Append(drvLine.Item("CalcDescription").ToString)

                    ' Val of the cell's text turns DBNull into 0 instead of failing, and
                    ' ConsignmentChildID, ManualPrice and UseManualPrice are read the same way.
                    .PricedOK = Val(drvLine.Item("PricedOK").ToString)
                    .ConsignmentChildID = Val(drvLine.Item("ConsignmentChildID").ToString)
                    .ProdAltUOMID = drvLine.Item("ProdAltUOMID")
                    .UOMID = drvLine.Item("UOMID")

                    If eTableType = clsConsignmentLine.EnumConsignmentLineTable.ConsignmentLine Then
                        .CustomerOrderLineID = drvLine.Item("CustomerOrderLineID")
                        .StockOrderLineID = drvLine.Item("StockOrderLineID")
                        .UnitQty = drvLine.Item("UnitQty")
                        ' A NULL cost weight leaves CostWeight at the value the new object already
                        ' has.
                        If IsDBNull(drvLine.Item("CostWeight")) = False Then
                            .CostWeight = drvLine.Item("CostWeight")
                        End If
                    End If

                    .ManualPrice = Val(drvLine.Item("ManualPrice").ToString)
                    .UseManualPrice = Val(drvLine.Item("UseManualPrice").ToString)

                    drvLine = Nothing
                End If

            End With
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an empty lines table with typed columns. GetConsignmentLines returns it when the line
    ''' query fails, so callers still get the columns they bind to, with no rows.
    ''' </summary>
    Friend Shared Function InitialiseConsignmentLinesDataset(ByVal typConnection As clsConnectionVars) As DataSet
        InitialiseConsignmentLinesDataset = New DataSet
        InitialiseConsignmentLinesDataset.Tables.Add(New DataTable("Table"))

        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("ID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("ConsignmentID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("LineNumber", GetType(Long))) 'Integer, but long here in case client types a long
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("Reference", GetType(Long))) 'String, but long here in case client types a number
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("ProductID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("Description", GetType(String)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("CommodityID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("CommodityCode", GetType(String)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("CommodityDesc", GetType(String)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("Items", GetType(Integer)))

        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("Pallets", GetType(Integer)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("PalletTypeID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("PalletType", GetType(String)))

        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("PalletSpaces", GetType(Integer)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("Weight", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("Width", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("Height", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("Length", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("Cubic", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("CubicWeight", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("StartAmount", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("EndAmount", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("NetAmount", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("Density", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("ChargeQuantity", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("ChargingMethodID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("ChargeRate", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("TaxID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("LineTax", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("LineTotal", GetType(Double)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("Comment", GetType(String)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGWeight", GetType(String)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGWeightValue", GetType(Decimal)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGWeightType", GetType(Char)))

        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGClassID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGClass", GetType(String)))

        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGSubClassID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGSubClass", GetType(String)))

        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGUNIDNumber", GetType(String)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGShippingDesc", GetType(String)))

        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGPackGroupID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGPackGroup", GetType(String)))

        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGPackTypeDesc", GetType(String)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGNumberOfPacks", GetType(Integer)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DGQty", GetType(Double)))

        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DG_UOMID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("DG_UOM", GetType(String)))

        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("FreightTypeID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("FreightType", GetType(String)))

        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("ProdAltUOMID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("UOMID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("CustomerOrderLineID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("StockOrderLineID", GetType(Long)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("UnitQty", GetType(Decimal)))
        InitialiseConsignmentLinesDataset.Tables(0).Columns.Add(New DataColumn("CostWeight", GetType(Decimal)))

        Return InitialiseConsignmentLinesDataset
    End Function

    ''' <summary>
    ''' Loads the consignment's lines into typTMS_Consignment through PopulateLines and returns the
    ''' raw dataset for display. On a query error it returns the empty schema from
    ''' InitialiseConsignmentLinesDataset and populates from the DataView created at the start. On
    ''' an exception it returns a new empty DataSet.
    ''' </summary>
    Public Shared Function GetConsignmentLines(ByVal typTMS_Consignment As cls_TMS_Consignment,
                            ByVal typConnection As clsConnectionVars,
                            Optional ByVal eTableType As clsConsignmentLine.EnumConsignmentLineTable = clsConsignmentLine.EnumConsignmentLineTable.ConsignmentLine,
                            Optional ByVal bDoNotPopulateItems As Boolean = False) As DataSet
        Dim dsLines As DataSet
        Dim sSQL As String = ""

        Try
            Dim dtvLines As New DataView

            sSQL = GetSQL_TMS_ConsignmentLine(" WHERE ConsignmentID = " & typTMS_Consignment.ID, typConnection, eTableType)

            dsLines = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dsLines) = TrueFalseErrorType.Error Then
                dsLines = InitialiseConsignmentLinesDataset(typConnection)
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                dtvLines = New DataView(dsLines.Tables(0))
                ' SetDefault runs after the view is created; both refer to the same table, so the
                ' view shows its result.
                gcmlFunction.SetDefault(dsLines)
            End If

            PopulateLines(dtvLines, typTMS_Consignment, typConnection, eTableType, bDoNotPopulateItems)

            Return dsLines
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
            Return New DataSet
        End Try
    End Function

    ''' <summary>
    ''' True when any manifest line exists for the consignment. sManifestNo is then set from the
    ''' lowest-ID manifest line's manifest. A query error or exception also returns True, so
    ''' SaveConsignmentLines refuses the auto pickup change when the check cannot run. The connector
    ''' error is cleared on the query error path.
    ''' </summary>
    Public Shared Function IsConsignmentManifested(ByVal lConsignmentID As Long,
                               ByRef sManifestNo As String,
                               ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String = ""
        Dim dsCheck As DataSet
        Dim blnReturn As Boolean = True

        Try
            Dim clsData As New clsTrackingParams(typConnection)

            sSQL = "SELECT TOP 1 TMS_ManifestLine.ID, TMS_Manifest.ManifestNumber FROM TMS_ManifestLine "
            sSQL &= " LEFT JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID "
            sSQL &= " WHERE ConsignmentID = " & lConsignmentID
            sSQL &= " ORDER BY TMS_ManifestLine.ID"

            dsCheck = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCheck)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                    blnReturn = True
                Case TrueFalseErrorType.False
                    sManifestNo = dsCheck.Tables(0).Rows(0).Item("ManifestNumber").ToString
                    blnReturn = True

                Case TrueFalseErrorType.True

                    blnReturn = False
            End Select

            Return blnReturn
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)

            Return True
        End Try
    End Function

    ''' <summary>
    ''' True when the consignment has a depot row at the given depot that is marked as arrived. A
    ''' query error, an exception or no such row returns False.
    ''' </summary>
    Public Shared Function IsAtFinalDepot(ByVal lConsignmentID As Long,
                                            ByVal lDestinationDepotID As Long,
                                            ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String = ""
        Dim dsCheck As DataSet

        Try
            Dim clsData As New clsTrackingParams(typConnection)

            sSQL = "SELECT ID FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & lConsignmentID
            sSQL &= " AND LocationReferenceID = " & lDestinationDepotID
            sSQL &= " AND LocationReferenceTypeID = " & clsData.DepotLocationID
            sSQL &= " AND InActualFlag = " & YesNoType.Yes

            dsCheck = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCheck)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' True when a Delivery-type manifest line exists, with sManifestNo taken from the first
    ''' returned row; the query has no ORDER BY. Unlike IsConsignmentManifested, a query error or
    ''' exception returns False here.
    ''' </summary>
    Public Shared Function IsManifestedForLocalDelivery(ByVal lConsignmentID As Long,
                                                           ByRef sManifestNo As String,
                                                           ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String = ""
        Dim dsManifest As DataSet

        Try

            sSQL = "SELECT TMS_Manifest.ManifestNumber FROM TMS_ManifestLine "
            sSQL &= " LEFT JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID"
            sSQL &= " WHERE TMS_ManifestLine.ConsignmentID = " & lConsignmentID
            sSQL &= " AND TMS_ManifestLine.ManifestType = " & e_ManifestType.Delivery

            dsManifest = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsManifest)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    sManifestNo = dsManifest.Tables(0).Rows(0).Item("ManifestNumber").ToString
                    Return True
                Case TrueFalseErrorType.True

                    Return False
            End Select
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)

        End Try
        Return False



    End Function

    ''' <summary>
    ''' Sums Items plus Pallets over the consignment's lines. An aggregate without GROUP BY always
    ''' returns one row, so an ID with no lines gives a NULL sum, which Val reads as 0. For example,
    ''' lines with 3 items and 1 pallet, and 2 items and 0 pallets, give 6. A row where either
    ''' column is NULL adds nothing.
    ''' </summary>
    Public Shared Function GetTotalItems(ByVal lConsignmentID As Long,
                                            ByVal typConnection As clsConnectionVars) As Integer

        Dim sSQL As String = ""
        Dim dsTotal As DataSet
        Dim iReturn As Integer

        Try
            sSQL &= " SELECT SUM(Items + Pallets) AS TotalItems "
            sSQL &= " FROM TMS_ConsignmentLine "
            sSQL &= " WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID

            dsTotal = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTotal)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False

                    iReturn = Val(dsTotal.Tables(0).Rows(0).Item("TotalItems").ToString)
            End Select
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)

        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Same as GetTotalOfLines with Weight; errors there are reported there and give 0.
    ''' </summary>
    Public Shared Function GetTotalWeight(ByVal lConsignmentID As Long,
                                            ByVal typConnection As clsConnectionVars) As Decimal
        Dim decReturn As New Decimal
        Try
            decReturn = GetTotalOfLines(lConsignmentID, TotalType.Weight, typConnection)
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)

        End Try
        Return decReturn
    End Function

    ''' <summary>
    ''' Volume sums the Cubic column through GetTotalOfLines.
    ''' </summary>
    Public Shared Function GetTotalVolume(ByVal lConsignmentID As Long,
                                            ByVal typConnection As clsConnectionVars) As Decimal
        Dim decReturn As New Decimal
        Try
            decReturn = GetTotalOfLines(lConsignmentID, TotalType.Volume, typConnection)
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)

        End Try
        Return decReturn
    End Function

    ''' <summary>
    ''' Returns the SUM chosen by eTotalType over the consignment's lines, read back through Val and
    ''' stored as Decimal. No lines, a query error or an exception gives 0. For example, Weight over
    ''' lines of 120.5 and 80 returns 200.5.
    ''' </summary>
    Public Shared Function GetTotalOfLines(ByVal lConsignmentID As Long,
                                           ByVal eTotalType As TotalType,
                                            ByVal typConnection As clsConnectionVars) As Decimal

        Dim sSQL As String = ""
        Dim dsTotal As DataSet
        Dim decReturn As New Decimal
        Try
            sSQL &= " SELECT "
            Select Case eTotalType
                Case TotalType.ItemsPallets
                    sSQL &= " SUM(Items + Pallets) "
                Case TotalType.Items
                    sSQL &= " SUM(Items) "
                Case TotalType.Pallets
                    sSQL &= " SUM(Pallets) "
                Case TotalType.Weight
                    sSQL &= " SUM(Weight) "
                Case TotalType.Volume
                    sSQL &= " SUM(Cubic) "
            End Select
            sSQL &= " AS TotalAmount "
            sSQL &= " FROM TMS_ConsignmentLine "
            sSQL &= " WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID

            dsTotal = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTotal)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    decReturn = Val(dsTotal.Tables(0).Rows(0).Item("TotalAmount").ToString)
            End Select
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)

        End Try
        Return decReturn
    End Function

    ''' <summary>
    ''' Returns the lines of a consignment given only its ID, using a temporary consignment object
    ''' whose split flag is looked up first. For a split consignment the item lines are queried too,
    ''' unless bDoNotPopulateItems is set. The result is an empty array on a query error or
    ''' exception.
    ''' </summary>
    Public Shared Function GetConsignmentLines(ByVal lConsignmentID As Long,
                                               ByVal typConnection As clsConnectionVars,
                                               Optional ByVal eTableType As clsConsignmentLine.EnumConsignmentLineTable = clsConsignmentLine.EnumConsignmentLineTable.ConsignmentLine,
                                               Optional ByVal bDoNotPopulateItems As Boolean = False) As cls_TMS_ConsignmentLine()

        GetConsignmentLines = {}

        Try
            GetConsignmentLines = {}

            Dim dsLines As DataSet
            Dim sSQL As String = ""
            Dim typTMS_Consignment As New cls_TMS_Consignment
            Dim dtvLines As New DataView

            typTMS_Consignment.ID = lConsignmentID

            typTMS_Consignment._IsSplit = clsConsignment.IsConsignmentSplit(lConsignmentID, typConnection)

            sSQL = GetSQL_TMS_ConsignmentLine(" WHERE ConsignmentID = " & lConsignmentID, typConnection, eTableType)

            With typConnection.dbcConnector

                dsLines = typConnection.dbcConnector.GetDataSet(sSQL)
                If .DatasetIsEmpty(dsLines) = TrueFalseErrorType.Error Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Else
                    dtvLines = New DataView(dsLines.Tables(0))

                    gcmlFunction.SetDefault(dsLines)

                    If typTMS_Consignment._IsSplit = True Then
                        If bDoNotPopulateItems = False Then

                            sSQL = clsCNItemLine.GetSQL_TMS_CNItemLine("WHERE ConsignmentLineID IN " &
                                                                        "(SELECT ID FROM TMS_ConsignmentLine " &
                                                                        "WHERE ConsignmentID = " & lConsignmentID & ")",
                                                                         typConnection)
                            Dim dsItems As DataSet
                            Dim errValue As TrueFalseErrorType
                            dsItems = typConnection.dbcConnector.GetDataSet(sSQL)
                            errValue = typConnection.dbcConnector.DatasetIsEmpty(dsItems)

                            Select Case errValue

                                Case TrueFalseErrorType.Error
                                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                            typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                                Case Else
                                    gcmlFunction.SetDefault(dsLines)

                                    ' A DataTable can belong to only one DataSet, so it is removed
                                    ' from dsItems before being added to dsLines under the name
                                    ' table1. The item rows then sit in the same DataSet as the
                                    ' view's table when PopulateLines runs.
                                    Dim tbl As System.Data.DataTable = dsItems.Tables(0)
                                    dsItems.Tables.RemoveAt(0)
                                    tbl.TableName = "table1"
                                    dsLines.Tables.Add(tbl)

                            End Select
                        End If
                    End If

                End If
            End With

            PopulateLines(dtvLines, typTMS_Consignment, typConnection, eTableType, bDoNotPopulateItems)

            GetConsignmentLines = typTMS_Consignment.ConsignmentLines
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
        End Try
        Return GetConsignmentLines
    End Function

    ''' <summary>
    ''' Builds the line SELECT with each parameter code and description joined from Param.
    ''' sCondition is appended as given, so it must be empty or a complete WHERE clause. The order
    ''' by ID gives lines in insertion order. Template lines omit the DG weight and order-line
    ''' columns, matching what Populate_TMS_ConsignmentLine reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentLine(ByVal sCondition As String,
                                         ByVal typConnection As clsConnectionVars,
                                         Optional ByVal eTableType As clsConsignmentLine.EnumConsignmentLineTable = clsConsignmentLine.EnumConsignmentLineTable.ConsignmentLine) As String

        Dim sSQL As String = ""

        Try
            Dim sTable As String = ""
            If eTableType = EnumConsignmentLineTable.ConsignmentTemplateLine Then
                sTable = "TMS_ConsignmentTemplateLine"
            Else
                sTable = "TMS_ConsignmentLine"
            End If
            sSQL = " SELECT "
            sSQL &= "  " & sTable & ".[ID] "
            sSQL &= ", " & sTable & ".[ConsignmentID] "
            sSQL &= ", [LineNumber] "
            sSQL &= ", [Reference] "
            sSQL &= ", [ProductID] "
            sSQL &= ", " & sTable & ".[Description] "
            sSQL &= ", [CommodityID] "
            sSQL &= ", [CommodityParam].[Code] as [CommodityCode]"
            sSQL &= ", [CommodityParam].[Description] as [CommodityDesc]"
            sSQL &= ", [Items] "
            sSQL &= ", [Pallets] "
            sSQL &= ", [PalletTypeID] "
            sSQL &= ", [PalletParam].[Code] as [PalletType]"
            sSQL &= ", [PalletSpaces] "
            sSQL &= ", [Weight] "
            sSQL &= ", [Width] "
            sSQL &= ", [Length] "
            sSQL &= ", [Height] "
            sSQL &= ", [Cubic] "
            sSQL &= ", [CubicWeight] "
            sSQL &= ", [ChargeQuantity] "
            sSQL &= ", [ChargingMethodID] "
            sSQL &= ", [ChrgMethodParam].[Code] as [ChargingMethod]"
            sSQL &= ", [ChargeRate] "
            sSQL &= ", [ChargeFixedAmt] "
            sSQL &= ", [MinChargeAmt] "
            sSQL &= ", [TaxID] "
            sSQL &= ", [LineTax] "
            sSQL &= ", [LineTotal] "
            sSQL &= ", [Comment] "
            sSQL &= ", [DGClassID] "
            sSQL &= ", [DGClassParam].[Code] as [DGClass]"
            sSQL &= ", [DGSubClassID] "
            sSQL &= ", [DGSubClassParam].[Code] as [DGSubClass]"
            sSQL &= ", [DGUNIDNumber] "
            sSQL &= ", [DGShippingDesc]"
            sSQL &= ", [DGPackGroupID] "
            sSQL &= ", [DGPackGroupParam].[Code] as [DGPackGroup]"
            sSQL &= ", [DGPackTypeDesc] "
            sSQL &= ", [DGNumberOfPacks] "
            sSQL &= ", [DGQty] "
            sSQL &= ", [DG_UOMID] "
            sSQL &= ", [DG_UOMParam].[Code] as [DG_UOM]"
            sSQL &= ", [FreightTypeID] "
            sSQL &= ", [DGFreightFlag] "
            sSQL &= ", [FreightTypeParam].[Code] as [FreightType] "
            sSQL &= ", [FreightTypeParam].[FlagField1] as [DGFreightFlag] "

            If eTableType = EnumConsignmentLineTable.ConsignmentLine Then
                ' DGWeight is a display column: the converted DGWeightValue followed by the
                ' DGWeightType code when the value is nonzero, otherwise an empty string.
                sSQL &= ", CASE WHEN [DGWeightValue] <> 0 "
                sSQL &= "       THEN CONVERT(VARCHAR(100), [DGWeightValue]) + [DGWeightType] "
                sSQL &= "  ELSE '' END AS [DGWeight]"
                sSQL &= ", [DGWeightValue] "
                sSQL &= ", [DGWeightType] "
            End If

            sSQL &= ", [CommodityDetailDesc] "
            sSQL &= ", [CalcDescription] "
            sSQL &= ", [PricedOK] "
            sSQL &= ", [ConsignmentChildID] "


            sSQL &= ", [StartAmount] "
            sSQL &= ", [EndAmount] "
            sSQL &= ", [NetAmount] "
            sSQL &= ", [Density] "
            sSQL &= ", [ProdAltUOMID] "
            sSQL &= ", [UOMID] "
            sSQL &= ", isnull([UOMParam].[Code], '') as [UOMCode]"

            If eTableType = EnumConsignmentLineTable.ConsignmentLine Then
                sSQL &= ", [CustomerOrderLineID] "
                sSQL &= ", [StockOrderLineID] "
                sSQL &= ", [UnitQty] "
                sSQL &= ", [CostWeight] "
            End If

            sSQL &= ", [PackageTypeID] "

            sSQL &= ", [ManualPrice] "
            sSQL &= ", [UseManualPrice] "

            sSQL &= " FROM " & sTable & " "

            sSQL &= " LEFT JOIN [Param] AS [CommodityParam] ON " & sTable & ".[CommodityID]  = [CommodityParam].[ID] "
            sSQL &= " LEFT JOIN [Param] AS [PalletParam] ON " & sTable & ".[PalletTypeID]  = [PalletParam].[ID] "
            sSQL &= " LEFT JOIN [Param] AS [ChrgMethodParam] ON " & sTable & ".[ChargingMethodID]  = [ChrgMethodParam].[ID] "
            sSQL &= " LEFT JOIN [Param] AS [DGClassParam] ON " & sTable & ".[DGClassID]  = [DGClassParam].[ID] "
            sSQL &= " LEFT JOIN [Param] AS [DGSubClassParam] ON " & sTable & ".[DGSubClassID]  = [DGSubClassParam].[ID] "
            sSQL &= " LEFT JOIN [Param] AS [DGPackGroupParam] ON " & sTable & ".[DGPackGroupID]  = [DGPackGroupParam].[ID] "
            sSQL &= " LEFT JOIN [Param] AS [DG_UOMParam] ON " & sTable & ".[DG_UOMID]  = [DG_UOMParam].[ID] "
            sSQL &= " LEFT JOIN [Param] AS [FreightTypeParam] ON " & sTable & ".[FreightTypeID]  = [FreightTypeParam].[ID] "
            sSQL &= " LEFT JOIN [Param] AS [UOMParam] ON " & sTable & ".[UOMID]  = [UOMParam].[ID] "

            sSQL &= sCondition

            sSQL &= " ORDER BY " & sTable & ".[ID] "
        Catch Exception As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Selects every stored column of TMS_ConsignmentLine with no parameter joins. sCondition is
    ''' appended as given before the order by ID.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentLine_All(ByVal sCondition As String,
                                         ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT * "
            sSQL &= " FROM [TMS_ConsignmentLine] "
            sSQL &= sCondition
            sSQL &= " ORDER BY [TMS_ConsignmentLine].[ID] "
        Catch Exception As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE of every editable column, matched by the line's ID. String values go
    ''' through Str2SQL, and numbers are concatenated as their text. ConsignmentID is not in the SET
    ''' list, so an update never moves a line to another consignment.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentLine(ByVal typTMS_ConsignmentLine As cls_TMS_ConsignmentLine, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typTMS_ConsignmentLine
                sSQL = " UPDATE [TMS_ConsignmentLine] "

                sSQL &= " SET "
                sSQL &= " [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQL &= " ,[Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL &= " ,[ProductID] = " & .ProductID
                sSQL &= " ,[Description] = " & typConnection.dbcConnector.Str2SQL(.Description)

                sSQL &= " ,[CommodityID] = " & .CommodityID

                sSQL &= " ,[Items] = " & .Items
                sSQL &= " ,[Pallets] = " & .Pallets

                sSQL &= " ,[PalletTypeID] = " & .PalletTypeID
                sSQL &= " ,[PalletSpaces] = " & .PalletSpaces
                sSQL &= " ,[Weight] = " & .Weight
                sSQL &= " ,[Width] = " & .Width
                sSQL &= " ,[Length] = " & .Length
                sSQL &= " ,[Height] = " & .Height
                sSQL &= " ,[Cubic] = " & .Cubic
                sSQL &= " ,[CubicWeight] = " & .CubicWeight
                sSQL &= " ,[ChargeQuantity] = " & .ChargeQuantity
                sSQL &= " ,[ChargingMethodID] = " & .ChargingMethodID
                sSQL &= " ,[ChargeRate] = " & .ChargeRate
                sSQL &= " ,[ChargeFixedAmt] = " & .ChargeFixedAmt
                sSQL &= " ,[MinChargeAmt] = " & .MinChargeAmt
                sSQL &= " ,[TaxID] = " & .TaxID
                sSQL &= " ,[LineTax] = " & .LineTax
                sSQL &= " ,[LineTotal] = " & .LineTotal
                sSQL &= " ,[Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
                sSQL &= " ,[DGClassID] = " & .DGClassID
                sSQL &= " ,[DGSubClassID] = " & .DGSubClassID

                sSQL &= " ,[DGUNIDNumber] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL &= " ,[DGShippingDesc] = " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL &= " ,[DGPackGroupID] = " & .DGPackGroupID
                sSQL &= " ,[DGPackTypeDesc] = " & typConnection.dbcConnector.Str2SQL(.DGPackTypeDesc)
                sSQL &= " ,[DGNumberOfPacks] = " & .DGNumberOfPacks

                sSQL &= " ,[DGQty] = " & .DGQty
                sSQL &= " ,[DG_UOMID] = " & .DG_UOMID

                sSQL &= " ,[FreightTypeID] = " & .FreightTypeID

                sSQL &= " ,[DGFreightFlag] = " & .DGFreightFlag
                sSQL &= " ,[DGWeightValue] = " & .DGWeightValue
                sSQL &= " ,[DGWeightType] = " & typConnection.dbcConnector.Str2SQL(.DGWeightType)

                sSQL &= " ,[CommodityDetailDesc] = " & typConnection.dbcConnector.Str2SQL(.CommodityDetailDesc.ToString)
                sSQL &= " ,[CalcDescription] = " & typConnection.dbcConnector.Str2SQL(.CalcDescription.ToString)
                sSQL &= " ,[PricedOK] = " & .PricedOK
                sSQL &= " ,[ConsignmentChildID] = " & .ConsignmentChildID

                sSQL &= " ,[StartAmount] = " & .StartAmount
                sSQL &= " ,[EndAmount] = " & .EndAmount
                sSQL &= " ,[NetAmount] = " & .NetAmount
                sSQL &= " ,[Density] = " & .Density
                sSQL &= ", [ProdAltUOMID] = " & .ProdAltUOMID
                sSQL &= ", [UOMID] = " & .UOMID

                sSQL &= ", [CustomerOrderLineID] = " & .CustomerOrderLineID
                sSQL &= ", [StockOrderLineID] = " & .StockOrderLineID
                sSQL &= ", [UnitQty] = " & .UnitQty
                sSQL &= ", [PackageTypeID] = " & .PackageTypeID
                sSQL &= ", [CostWeight] = " & .CostWeight

                sSQL &= ", [ManualPrice] = " & .ManualPrice
                sSQL &= ", [UseManualPrice] = " & .UseManualPrice
                sSQL &= " WHERE "

                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch Exception As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Insert_TMS_ConsignmentLine(ByVal typTMS_ConsignmentLine As cls_TMS_ConsignmentLine,
                                                                 ByVal typConnection As clsConnectionVars,
                                                                 Optional sConsignmentIDSQL As String = "") As String

        Dim sSQL As String = ""

        Try
            With typTMS_ConsignmentLine

                sSQL = " INSERT INTO [TMS_ConsignmentLine] "
                sSQL &= " ( "
                sSQL &= "  [ConsignmentID] "
                sSQL &= ", [LineNumber] "
                sSQL &= ", [Reference] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [Description] "

                sSQL &= ", [CommodityID] "

                sSQL &= ", [Items] "
                sSQL &= ", [Pallets] "
                sSQL &= ", [PalletTypeID] "
                sSQL &= ", [PalletSpaces] "
                sSQL &= ", [Weight] "
                sSQL &= ", [Width] "
                sSQL &= ", [Length] "
                sSQL &= ", [Height] "
                sSQL &= ", [Cubic] "
                sSQL &= ", [CubicWeight] "
                sSQL &= ", [ChargeQuantity] "
                sSQL &= ", [ChargingMethodID] "
                sSQL &= ", [ChargeRate] "
                sSQL &= ", [ChargeFixedAmt] "
                sSQL &= ", [MinChargeAmt] "
                sSQL &= ", [TaxID] "
                sSQL &= ", [LineTax] "
                sSQL &= ", [LineTotal] "
                sSQL &= ", [Comment] "
                sSQL &= ", [DGClassID] "
                sSQL &= ", [DGSubClassID] "

                sSQL &= ", [DGUNIDNumber] "
                sSQL &= ", [DGShippingDesc]"
                sSQL &= ", [DGPackGroupID] "
                sSQL &= ", [DGPackTypeDesc] "
                sSQL &= ", [DGNumberOfPacks] "

                sSQL &= ", [DGQty] "
                sSQL &= ", [DG_UOMID] "

                sSQL &= ", [FreightTypeID] "

                sSQL &= ", [DGFreightFlag] "
                sSQL &= ", [DGWeightValue] "
                sSQL &= ", [DGWeightType] "

                sSQL &= ", [CommodityDetailDesc] "
                sSQL &= ", [CalcDescription] "
                sSQL &= ", [PricedOK] "
                sSQL &= ", [ConsignmentChildID] "

                sSQL &= ", [StartAmount] "
                sSQL &= ", [EndAmount] "
                sSQL &= ", [NetAmount] "
                sSQL &= ", [Density] "
                sSQL &= ", [ProdAltUOMID] "
                sSQL &= ", [UOMID] "

                sSQL &= ", [CustomerOrderLineID] "
                sSQL &= ", [StockOrderLineID] "
                sSQL &= ", [UnitQty] "
                sSQL &= ", [PackageTypeID] "
                sSQL &= ", [CostWeight] "

                sSQL &= ", [ManualPrice] "
                sSQL &= ", [UseManualPrice] "

                sSQL &= " ) " & vbNewLine

                sSQL &= " VALUES "
                sSQL &= " ( "

                If .ConsignmentID > 0 Then
                    sSQL &= " " & .ConsignmentID
                ElseIf sConsignmentIDSQL.Length > 0 Then
                    sSQL &= " " & sConsignmentIDSQL & " "
                Else
                    sSQL &= "  @ConsignmentID "
                End If

                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL &= ", " & .ProductID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)

                sSQL &= ", " & .CommodityID

                sSQL &= ", " & .Items
                sSQL &= ", " & .Pallets
                sSQL &= ", " & .PalletTypeID
                sSQL &= ", " & .PalletSpaces
                sSQL &= ", " & .Weight
                sSQL &= ", " & .Width
                sSQL &= ", " & .Length
                sSQL &= ", " & .Height
                sSQL &= ", " & .Cubic
                sSQL &= ", " & .CubicWeight
                sSQL &= ", " & .ChargeQuantity
                sSQL &= ", " & .ChargingMethodID
                sSQL &= ", " & .ChargeRate
                sSQL &= ", " & .ChargeFixedAmt
                sSQL &= ", " & .MinChargeAmt
                sSQL &= ", " & .TaxID
                sSQL &= ", " & .LineTax
                sSQL &= ", " & .LineTotal
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                sSQL &= ", " & .DGClassID
                sSQL &= ", " & .DGSubClassID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL &= ", " & .DGPackGroupID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DGPackTypeDesc)
                sSQL &= ", " & .DGNumberOfPacks

                sSQL &= ", " & .DGQty
                sSQL &= ", " & .DG_UOMID

                sSQL &= ", " & .FreightTypeID

                sSQL &= ", " & .DGFreightFlag
                sSQL &= ", " & .DGWeightValue
                ' An empty DGWeightType is written as 'K', so a new row always gets a weight type
                ' code. Updates write the property exactly as it is.
                If .DGWeightType = vbNullString Then
                    sSQL &= ", 'K'"
                Else
                    sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DGWeightType)
                End If

                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CommodityDetailDesc.ToString)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CalcDescription.ToString)
                sSQL &= ", " & .PricedOK
                sSQL &= ", " & .ConsignmentChildID

                sSQL &= ", " & .StartAmount
                sSQL &= ", " & .EndAmount
                sSQL &= ", " & .NetAmount
                sSQL &= ", " & .Density
                sSQL &= ", " & .ProdAltUOMID
                sSQL &= ", " & .UOMID

                sSQL &= ", " & .CustomerOrderLineID
                sSQL &= ", " & .StockOrderLineID
                sSQL &= ", " & .UnitQty
                sSQL &= ", " & .PackageTypeID
                sSQL &= ", " & .CostWeight

                sSQL &= ", " & .ManualPrice
                sSQL &= ", " & .UseManualPrice


                sSQL &= " ) "

            End With
        Catch Exception As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes the line row. For a positive ID it then deletes the planning and manifest rows of
    ''' the line's item lines, and finally the item lines. The item lines go last because the two
    ''' earlier deletes find their rows through TMS_CNItemLine and would match nothing once those
    ''' rows were gone.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentLine(ByVal lConsignmentLineID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = "DELETE FROM TMS_Consignmentline WHERE ID = " & lConsignmentLineID & vbNewLine
            If lConsignmentLineID > 0 Then
                sSQL &= " DELETE FROM " & "TMS_ConsignmentPlanning" & " WHERE CNItemLineID IN(SELECT ID FROM TMS_CNItemLine WHERE ConsignmentLineID = " & lConsignmentLineID & ")" & vbNewLine
                sSQL &= " DELETE FROM " & "TMS_ManifestLine" & " WHERE CNItemLineID IN(SELECT ID FROM TMS_CNItemLine WHERE ConsignmentLineID = " & lConsignmentLineID & ")" & vbNewLine
                sSQL &= " DELETE FROM " & "TMS_CNItemLine" & " WHERE ConsignmentLineID = " & lConsignmentLineID
            End If
        Catch Exception As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

End Class
