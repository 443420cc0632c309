' Builds the T-SQL that decides which consignment planning rows a manifest may take, and the
' scripts that attach rows to manifest lines or detach them. The filter builders return WHERE
' fragments over planning rows aliased TRK and consignments aliased C.
' GetSQL_AvailableConNotesFilter chooses which fragments to OR together by comparing the
' manifest's from and to depots. GetSQL_SetConsignmentToManifest writes a guarded batch that
' renumbers lines, inserts new ones and raises OutProposedFlag. SetConsignmentToActiveManifest
' adds last-updated and activation SQL and submits it in one call, while
' GetSQL_RemoveTrackingFromManifest undoes a line.
Imports CentralHandlerLibrary
Imports ClientSpecificInterface
Imports ICS_Enums
Imports ManageParameters
Imports Multilingual
Imports StdGrid
Imports UsrExceptLst
Imports AdvancedTextBox

Partial Public Class clsTMS_Manifest
    Implements iGetDetails


    ''' <summary>
    ''' Matches rows held at the from depot. The consignment's delivery depot must be the tracking
    ''' location, the location type one of two TRACKING_LOCATION parameter IDs and the status one of
    ''' two TRACKING_STATUS parameter IDs, and more must have come in than gone out. The IDs are
    ''' looked up while the string is built, so the fragment holds literal numbers. On error the
    ''' partly built text is returned.
    ''' </summary>
    Public Shared Function GetSQL_FilterForOffsiteReturn(lManifestFromDepotID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL &= " ( " & vbNewLine
            sSQL &= "     C.[DeliveryDepotID] = TRK.[LocationReferenceID] " & vbNewLine
            sSQL &= "     AND " & vbNewLine
            sSQL &= "     TRK.[LocationReferenceTypeID] IN( " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 2, ReturnTypes.NumField1)
            sSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 3, ReturnTypes.NumField1) & ")" & vbNewLine
            sSQL &= "     AND " & vbNewLine
            sSQL &= "     TRK.[LocationReferenceID] = " & lManifestFromDepotID & vbNewLine
            sSQL &= "     AND " & vbNewLine
            sSQL &= "     [TRK].[StatusID] IN (" & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 21, ReturnTypes.NumField1)
            sSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 20, ReturnTypes.NumField1) & ")" & vbNewLine
            sSQL &= "    AND " & GetSQL_InGreaterThanOutStatement(typConnection)
            sSQL &= " ) " & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Matches rows waiting for delivery. The tracking location must be of the depot type and equal
    ''' both the manifest's to depot and the consignment's delivery depot, and in must still exceed
    ''' out. On error the caller gets an EXEC LogCriticalError statement naming this method in place
    ''' of the fragment.
    ''' </summary>
    Private Shared Function GetSQL_FilterForDelivery(lManifestToDepotID As Long, typTrackingParams As clsTrackingParams, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try


            sSQL &= " ( " & vbNewLine
            sSQL &= "     C.[DeliveryDepotID] = TRK.[LocationReferenceID] " & vbNewLine
            sSQL &= "     AND " & vbNewLine
            sSQL &= "     TRK.[LocationReferenceTypeID] = " & typTrackingParams.DepotLocationID & vbNewLine
            sSQL &= "     AND " & vbNewLine
            sSQL &= "     TRK.[LocationReferenceID] = " & lManifestToDepotID & vbNewLine
            sSQL &= "     AND " & vbNewLine & GetSQL_InGreaterThanOutStatement(typConnection) & vbNewLine
            sSQL &= " ) " & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Chooses fragments by route. Equal from and to depots OR together the pickup, offsite pickup,
    ''' offsite return and delivery fragments. Any other pair, such as 7 to 9, uses only the
    ''' line-haul fragment, which also receives the sub-manifests and bShowAll. The pieces are
    ''' joined by OR with no outer brackets, so a caller adding AND conditions must wrap the result.
    ''' </summary>
    Shared Function GetSQL_AvailableConNotesFilter(lstSubManifest As List(Of cls_TMS_Manifest), lManifestFromDepotID As Long, lManifestToDepotID As Long, typTrackParams As clsTrackingParams, typConnection As clsConnectionVars, Optional bShowAll As Boolean = False) As String
        Dim sSQL As String = ""

        Try

            If lManifestFromDepotID = lManifestToDepotID Then
                sSQL &= GetSQL_FilterForPickup(lManifestFromDepotID, typTrackParams, typConnection)

                ' The separator is added only once text precedes it, so the string never begins
                ' with OR.
                If sSQL <> "" Then sSQL &= " OR "
                sSQL &= GetSQL_FilterForOffsitePickup(lManifestFromDepotID, typConnection)

                If sSQL <> "" Then sSQL &= " OR "
                sSQL &= GetSQL_FilterForOffsiteReturn(lManifestFromDepotID, typConnection)

                If sSQL <> "" Then sSQL &= " OR "
                sSQL &= GetSQL_FilterForDelivery(lManifestToDepotID, typTrackParams, typConnection)

            Else
                sSQL &= GetSQL_FilterForLineHaul(lstSubManifest, typTrackParams, lManifestFromDepotID, lManifestToDepotID, bShowAll, typConnection)
            End If
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Ignores whether the depots match and always ORs pickup at the from depot, delivery at the to
    ''' depot and line haul between them.
    ''' </summary>
    Shared Function GetSQL_AvailableConNotesFilter_ForManifestPlanning(lstSubManifest As List(Of cls_TMS_Manifest), lManifestFromDepotID As Long, lManifestToDepotID As Long, typTrackParams As clsTrackingParams, typConnection As clsConnectionVars, Optional bShowAll As Boolean = False) As String
        Dim sSQL As String = ""

        Try
            sSQL &= GetSQL_FilterForPickup(lManifestFromDepotID, typTrackParams, typConnection)

            If sSQL <> "" Then sSQL &= " OR "
            sSQL &= GetSQL_FilterForDelivery(lManifestToDepotID, typTrackParams, typConnection)

            If sSQL <> "" Then sSQL &= " OR "
            sSQL &= GetSQL_FilterForLineHaul(lstSubManifest, typTrackParams, lManifestFromDepotID, lManifestToDepotID, bShowAll, typConnection)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Tests that all four in and out flags are zero, so the row is on no proposed or actual
    ''' movement. A prefix such as "TRK" becomes "TRK." and qualifies each column; with no prefix
    ''' the columns stay unqualified.
    ''' </summary>
    Shared Function GetSQL_EmptyInAndOutStatement(typConnection As clsConnectionVars, Optional sTableNamePrefix As String = "") As String
        Dim sSQL As String = ""

        Try
            If sTableNamePrefix <> "" Then sTableNamePrefix &= "."
            sSQL &= "   ( " & vbNewLine
            sSQL &= "       " & sTableNamePrefix & "[InProposedFlag] = 0 " & vbNewLine
            sSQL &= "       AND " & sTableNamePrefix & "[InActualFlag] = 0" & vbNewLine
            sSQL &= "       AND " & sTableNamePrefix & "[OutProposedFlag] = 0" & vbNewLine
            sSQL &= "       AND " & sTableNamePrefix & "[OutActualFlag] = 0" & vbNewLine
            sSQL &= "   ) " & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Shared availability test: a row counts as present while its in flags sum to more than its
    ''' out flags. Example: in 1+0 against out 0+0 gives 1 &gt; 0, which is available. Once
    ''' OutProposedFlag is set it becomes 1 &gt; 1, which is false, and the row leaves the lists.
    ''' The TRK alias is fixed, so the enclosing query must use it.
    ''' </summary>
    Shared Function GetSQL_InGreaterThanOutStatement(typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL &= "   ( " & vbNewLine
            sSQL &= "       TRK.[InProposedFlag] " & vbNewLine
            sSQL &= "       + " & vbNewLine
            sSQL &= "       TRK.[InActualFlag] " & vbNewLine
            sSQL &= "   ) " & vbNewLine
            sSQL &= "   > " & vbNewLine
            sSQL &= "   ( " & vbNewLine
            sSQL &= "       TRK.[OutProposedFlag]" & vbNewLine
            sSQL &= "       + " & vbNewLine
            sSQL &= "       TRK.[OutActualFlag] " & vbNewLine
            sSQL &= "   ) " & vbNewLine
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns one batch that adds the listed planning rows to lManifestID at iOrderPosition.
    ''' Everything sits inside an IF EXISTS guard. For Pickup manifests at least one listed row must
    ''' still have the pickup status; for other types at least one must pass the in-greater-than-out
    ''' test. If none qualifies, nothing changes. One qualifying row is enough, and then every
    ''' listed row is inserted and flagged.
    ''' </summary>
    Shared Function GetSQL_SetConsignmentToManifest(iOrderPosition As Integer, lstTrackingID As List(Of Long), lManifestID As Long, lManifestFleetID As Long, eManifestType As e_ManifestType, typTrackingParams As clsTrackingParams, typConnection As clsConnectionVars, Optional lLocalManifestCalculationID As Long = 0, Optional bAddDeliveryRuns As Boolean = False, Optional bPreventAddToNonSchedRuns As Boolean = False, Optional sTrackingIDSQLVar As String = "") As String
        Dim sSQL As String = ""

        Try

            Dim sTrackingSelect As String = ""
            ' When given, sTrackingIDSQLVar is placed unchanged inside IN (...). Otherwise the IDs
            ' are joined, so {10, 12} gives " (10,12) ".
            If sTrackingIDSQLVar <> "" Then
                sTrackingSelect = " (" & sTrackingIDSQLVar & ") "
            Else
                sTrackingSelect = " (" + String.Join(",", lstTrackingID) + ") "
            End If

            'First check to make sure it hasn't been scheduled already
            sSQL &= " IF EXISTS ( " & vbNewLine
            sSQL &= "   SELECT [ID] FROM [TMS_ConsignmentPlanning] AS TRK " & vbNewLine
            sSQL &= " WHERE ID IN " & sTrackingSelect & vbNewLine
            sSQL &= "   AND " & vbNewLine
            If eManifestType = e_ManifestType.Pickup Then
                sSQL &= " [StatusID] = " & typTrackingParams.PickupStatusID & vbNewLine
            Else
                sSQL &= GetSQL_InGreaterThanOutStatement(typConnection) & vbNewLine
            End If
            sSQL &= " ) " & vbNewLine
            sSQL &= "  BEGIN " & vbNewLine

            ' If the check fails, an IF that is never true is written. The BEGIN...END block that
            ' follows holds every change below, so the running script skips it. If the check
            ' passes, BEGIN is written with no IF, and the block always runs.
            If bPreventAddToNonSchedRuns Then
                If lstTrackingID IsNot Nothing Then
                    ' Every tracking ID is checked, stopping at the first that fails, and any failure
                    ' decides for the whole batch. The check queries the database now, while the script
                    ' is being built, not when the script later executes.
                    If Not lstTrackingID.TrueForAll(Function(lID) CheckIfDeliveryRunValidForAdd(lManifestID, lID, typConnection)) Then
                        sSQL &= " IF EXISTS (SELECT 1 WHERE 1 = 0) --Manifest is not valid for addition" & vbNewLine
                    End If
                    sSQL &= " BEGIN " & vbNewLine
                End If
            End If

            ' When a line already holds iOrderPosition, every line at or after it moves down by the
            ' number of lines being added, so the new lines keep their slots.
            sSQL &= " IF EXISTS (SELECT [ID] FROM [TMS_ManifestLine] WHERE [ManifestID] = " & lManifestID & " AND [OrderPosition] = " & iOrderPosition & ")" & vbNewLine
            ' The shift equals the number of listed IDs found in TMS_ConsignmentPlanning. Example:
            ' adding IDs 10 and 12 at position 3 moves lines at 3 and 4 to 5 and 6.
            sSQL &= " UPDATE [TMS_ManifestLine] SET [OrderPosition] = [OrderPosition] + (SELECT COUNT(*) FROM [TMS_ConsignmentPlanning] WHERE ID IN " & sTrackingSelect & ")" & vbNewLine
            sSQL &= "   ,[LastMovementDate] = GetDate() WHERE [ManifestID] = " & lManifestID & " AND [OrderPosition] >= " & iOrderPosition & vbNewLine & vbNewLine

            sSQL &= " INSERT INTO [TMS_ManifestLine] "
            sSQL &= " ( "
            sSQL &= "  [ManifestID] "
            sSQL &= ", [ConsignmentID] "
            sSQL &= ", [CNItemLineID] "
            sSQL &= ", [LineStatusID] "
            sSQL &= ", [OrderPosition] "
            sSQL &= ", [LocalManifestCalculationMethodID]"
            sSQL &= ", [ManifestType] "
            sSQL &= ", [ManifestFleetID] "
            sSQL &= ", [PrevPlanningID] "
            sSQL &= ", [NextPlanningID] "
            sSQL &= ", [LastMovementDate] "
            sSQL &= " ) " & vbNewLine

            sSQL &= "  SELECT " & vbNewLine
            sSQL &= "  " & lManifestID
            sSQL &= ", [ConsignmentID] "
            sSQL &= ", [CNItemLineID] "
            ' The line status is copied before the UPDATE below changes StatusID, so a pickup line
            ' keeps the status its row had when chosen.
            sSQL &= ", [StatusID] "
            ' iOrderPosition - 1 is evaluated before concatenation, so position 3 writes "+ 2".
            ' Rows numbered 1 and 2 in TRK.ID order then land at 3 and 4, filling the gap opened
            ' above.
            sSQL &= ", ROW_NUMBER() OVER (ORDER BY TRK.ID) + " & iOrderPosition - 1 & vbNewLine
            sSQL &= ", " & lLocalManifestCalculationID & vbNewLine
            sSQL &= ", " & eManifestType
            sSQL &= ", " & lManifestFleetID & vbNewLine
            ' PrevPlanningID links each line to its planning row;
            ' GetSQL_RemoveTrackingFromManifest joins on it to undo the flag.
            sSQL &= ", TRK.ID "
            sSQL &= ", 0 AS NextPlanningID "
            sSQL &= ", GetDate() AS LastMovementDate " & vbNewLine
            sSQL &= " FROM [TMS_ConsignmentPlanning] AS TRK" & vbNewLine
            sSQL &= " WHERE ID IN " & sTrackingSelect & vbNewLine & vbNewLine

            'Then set the proposed fields
            sSQL &= " UPDATE [TMS_ConsignmentPlanning] SET " & vbNewLine
            ' Setting OutProposedFlag to 1 makes the row fail the in-greater-than-out test, so it
            ' stops appearing as available. RemovedFromActiveManifestFlag is cleared in the same
            ' statement.
            sSQL &= "    [OutProposedFlag] = " & 1 & vbNewLine
            sSQL &= "   ,[LastMovementDate] = getdate() " & vbNewLine
            If eManifestType = e_ManifestType.Pickup Then
                sSQL &= "   ,[StatusID] = " & typTrackingParams.ScheduledStatusID & vbNewLine
            End If
            sSQL &= "   ,[RemovedFromActiveManifestFlag] = " & 0 & vbNewLine
            sSQL &= " FROM [TMS_ConsignmentPlanning] AS TRK "
            sSQL &= " WHERE ID IN " & sTrackingSelect & vbNewLine

            ' Links every positive delivery run on the rows' sales orders to the manifest. The NOT
            ' IN subquery skips runs that are already linked.
            If bAddDeliveryRuns Then
                sSQL &= " INSERT INTO TMS_ManifestDeliveryRun(ManifestID, DeliveryRunID) " & vbNewLine
                sSQL &= " SELECT " & lManifestID & ", SalesOrder.DeliveryRunID " & vbNewLine
                sSQL &= " FROM TMS_ConsignmentPlanning " & vbNewLine
                sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ConsignmentPlanning.ConsignmentID " & vbNewLine
                sSQL &= " INNER JOIN SalesOrder ON SalesOrder.ID = TMS_Consignment.CustomerOrderID " & vbNewLine
                sSQL &= " WHERE SalesOrder.DeliveryRunID > 0 AND SalesOrder.DeliveryRunID NOT IN " & vbNewLine
                sSQL &= " (SELECT DeliveryRunID FROM TMS_ManifestDeliveryRun WHERE ManifestID = " & lManifestID & ")" & vbNewLine
                sSQL &= " AND TMS_ConsignmentPlanning.ID IN " & sTrackingSelect & vbNewLine & vbNewLine
            End If

            ' Marks the manifest as needing its bulk slips printed again after its lines changed.
            sSQL &= " UPDATE TMS_Manifest SET BulkSlipPrintNeededFlag = " & 1 & " WHERE ID = " & lManifestID & vbNewLine & vbNewLine

            ' Closes the BEGIN opened by the delivery-run check. These conditions must match the
            ' ones above, or BEGIN and END would not pair.
            If bPreventAddToNonSchedRuns Then
                If lstTrackingID IsNot Nothing Then
                    sSQL &= " END " & vbNewLine
                End If
            End If

            'End if already scheduled check
            sSQL &= "END " & vbNewLine & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' A row comes back only when three things hold. Some link in TMS_ManifestDeliveryRun points to
    ''' a DoNotScheduleFlag run, this consignment's sales order has a positive run not yet on the
    ''' manifest, and the manifest itself holds a flagged run. That row carries the flagged run's
    ''' code. Every other path selects WHERE 1 = 0, which gives an empty result.
    ''' </summary>
    Private Shared Function CheckIfDeliveryRunValidForAdd(lManifestID As Long, sTrackingID As Long, typConnection As clsConnectionVars) As Boolean
        Try

            Dim sSQL As String = ""
            sSQL &= " IF EXISTS (SELECT TMS_ManifestDeliveryRun.ID FROM TMS_ManifestDeliveryRun "
            sSQL &= " INNER JOIN DeliveryRun ON DeliveryRun.ID = TMS_ManifestDeliveryRun.DeliveryRunID "
            sSQL &= " WHERE DeliveryRun.DoNotScheduleFlag = " & 1 & ")" & vbNewLine
            sSQL &= " BEGIN " & vbNewLine
            sSQL &= "   IF EXISTS(" & vbNewLine
            sSQL &= "       SELECT SalesOrder.DeliveryRunID " & vbNewLine
            sSQL &= "       FROM TMS_ConsignmentPlanning " & vbNewLine
            sSQL &= "       INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ConsignmentPlanning.ConsignmentID " & vbNewLine
            sSQL &= "       INNER JOIN SalesOrder ON SalesOrder.ID = TMS_Consignment.CustomerOrderID " & vbNewLine
            sSQL &= "       WHERE SalesOrder.DeliveryRunID > 0 AND SalesOrder.DeliveryRunID NOT IN " & vbNewLine
            sSQL &= "           (SELECT DeliveryRunID FROM TMS_ManifestDeliveryRun WHERE ManifestID = " & lManifestID & ")" & vbNewLine
            sSQL &= "       AND TMS_ConsignmentPlanning.ID = " & sTrackingID & ")" & vbNewLine
            sSQL &= "       SELECT TOP 1 CODE FROM DeliveryRun "
            sSQL &= "       INNER JOIN TMS_ManifestDeliveryRun ON TMS_ManifestDeliveryRun.DeliveryRunID = DeliveryRun.ID WHERE TMS_ManifestDeliveryRun.ManifestID = " & lManifestID
            sSQL &= "       AND DeliveryRun.DoNotScheduleFlag = 1 " & vbNewLine
            sSQL &= "   ELSE " & vbNewLine
            sSQL &= "       SELECT '' AS Code WHERE 1 = 0" & vbNewLine
            sSQL &= " END " & vbNewLine
            sSQL &= " ELSE " & vbNewLine
            sSQL &= "    SELECT '' AS Code WHERE 1 = 0"

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result means the add is allowed. A returned row shows message
            ' clsTMS_Manifest_1 with the run's code and gives False. Database errors and
            ' exceptions also give False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("clsTMS_Manifest_1", MsgBoxStyle.Exclamation, {ds.Tables(0).Rows(0).Item("Code").ToString})
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Wraps lTrackingID in a one-item list and passes every other argument unchanged to the list
    ''' overload.
    ''' </summary>
    Shared Function SetConsignmentToActiveManifest(iOrderPosition As Integer, lTrackingID As Long, lManifestID As Long, lManifestFleetID As Long,
                            eManifestType As e_ManifestType, typTrackingParams As clsTrackingParams,
                           typConnection As clsConnectionVars, Optional bUseExternalTxn As Boolean = False, Optional lLocalManifestCalculationMethodID As Long = 0, Optional bAddToDeliveryRuns As Boolean = False, Optional bPreventAddToNonSchedRuns As Boolean = False) As Boolean
        Dim bSuccess As Boolean = False
        Try

            Dim lstTrackingIDs As New List(Of Long) From {lTrackingID}
            bSuccess = SetConsignmentToActiveManifest(iOrderPosition, lstTrackingIDs, lManifestID, lManifestFleetID, eManifestType, typTrackingParams, typConnection, bUseExternalTxn, lLocalManifestCalculationMethodID, bAddToDeliveryRuns, bPreventAddToNonSchedRuns)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Concatenates, in this order, the manifest's last-updated stamp, the guarded insert batch and
    ''' the line activation SQL, then submits the whole string in one call.
    ''' </summary>
    Shared Function SetConsignmentToActiveManifest(iOrderPosition As Integer, lstTrackingID As List(Of Long), lManifestID As Long, lManifestFleetID As Long,
                            eManifestType As e_ManifestType, typTrackingParams As clsTrackingParams,
                           typConnection As clsConnectionVars, Optional bUseExternalTxn As Boolean = False, Optional lLocalManifestCalculationMethodID As Long = 0, Optional bAddToDeliveryRuns As Boolean = False, Optional bPreventAddToNonSchedRuns As Boolean = False) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            'Update the manifest's last updated
            sSQL &= GetSQLManifest_SetLastUpdated(lManifestID, typConnection, 0)

            sSQL &= GetSQL_SetConsignmentToManifest(iOrderPosition, lstTrackingID, lManifestID, lManifestFleetID, eManifestType, typTrackingParams, typConnection, lLocalManifestCalculationMethodID, bAddToDeliveryRuns, bPreventAddToNonSchedRuns)

            ' Supply and return empty-container manifests activate lines through the container
            ' builder; all other types use the regular manifest-line builder.
            If eManifestType = e_ManifestType.SupplyEmptyContainer Or eManifestType = e_ManifestType.ReturnEmptyContainer Then
                sSQL &= GetSQL_SetManifestContainerLineToActive(Nothing, typConnection, lstTrackingID, lManifestID)
            Else
                sSQL &= GetSQL_SetManifestLineToActive(Nothing, typTrackingParams, typConnection, 0, lstTrackingID, lManifestID)
            End If

            '***************************************************************************************************************************
            'EXECUTE
            '***************************************************************************************************************************
            If sSQL <> "" Then
                ' The script goes to ExecTransaction when bUseExternalTxn is set and to
                ' CompleteTransaction otherwise. bSuccess stays False for an empty script or an
                ' exception.
                If bUseExternalTxn Then
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                Else
                    bSuccess = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
                End If
            End If

            ' Existing lines at or after iOrderPosition are moved down inside the script, in the
            ' same block as the insert, so nothing is renumbered when no line is added.

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function


    ''' <summary>
    ''' Looks for another line of the manifest at iOrderPosition, skipping the line itself and any
    ''' line whose PrevPlanningID equals lManifestLineID. With no clash it returns True. With a
    ''' clash, each such line at or after the position moves down one, so lines at 4 and 5 become 5
    ''' and 6. The result is then the update's.
    ''' </summary>
    Shared Function CheckOrderPosition(iOrderPosition As Integer, lManifestLineID As Long, lManifestID As Long, typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = "SELECT ID from TMS_ManifestLine where ManifestID = " & lManifestID
            sSQL &= " AND ID <> " & lManifestLineID
            sSQL &= " AND PrevPlanningID <> " & lManifestLineID
            sSQL &= " AND OrderPosition = " & iOrderPosition
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(ds) Then
                bSuccess = True
            Else
                ' If the first clashing ID is not positive, no update runs and the result stays
                ' False.
                If CLng(ds.Tables(0).Rows(0).Item("ID")) > 0 Then
                    'Order Position is duplicating another line on the manifest
                    'We will increment it by 1
                    sSQL = "UPDATE TMS_ManifestLine Set OrderPosition = OrderPosition + 1 "
                    sSQL &= " ,LastMovementDate = GetDate() "
                    sSQL &= "WHERE ManifestID = " & lManifestID
                    sSQL &= " AND ID <> " & lManifestLineID
                    sSQL &= " AND PrevPlanningID <> " & lManifestLineID
                    sSQL &= " AND OrderPosition >= " & iOrderPosition

                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Removes one line. The planning row is found through the line's PrevPlanningID. Its
    ''' OutProposedFlag returns to 0, so it passes the in-greater-than-out test again, and a Pickup
    ''' row regains the pickup status. The UPDATE must come before the DELETE because it reaches
    ''' that row through the line the DELETE removes.
    ''' </summary>
    Shared Function GetSQL_RemoveTrackingFromManifest(lManifestLineID As Long, lManifestFleetID As Long, eManifestType As e_ManifestType, typTrackingParams As clsTrackingParams, lManifestID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim sWhereClause As String = ""
            Dim lstTrackingID As New List(Of Long)
            Dim typManifestLine As cls_TMS_ManifestLine = clsManifestLine.GetTMS_ManifestLine(lManifestLineID, typConnection)

            sWhereClause = " WHERE MTRK.ID = " & lManifestLineID & vbNewLine
            lstTrackingID.Add(typManifestLine.PrevPlanningID)
            'Remove the proposed items from the [TMS_ConsignmentPlanning]
            sSQL &= " UPDATE "
            sSQL &= "   [PRV] "
            sSQL &= " SET " & vbNewLine
            sSQL &= "    PRV.[OutProposedFlag]   = " & 0 & vbNewLine
            sSQL &= "   ,PRV.[LastMovementDate]   = getdate() " & vbNewLine
            If eManifestType = e_ManifestType.Pickup Then
                sSQL &= "   ,PRV.[StatusID] = " & typTrackingParams.PickupStatusID & vbNewLine
            End If
            sSQL &= "   FROM [TMS_ConsignmentPlanning] AS [PRV] " & vbNewLine
            sSQL &= "   INNER JOIN [TMS_ManifestLine] AS [MTRK] ON PRV.ID = MTRK.PrevPlanningID " & vbNewLine
            sSQL &= sWhereClause & vbNewLine & vbNewLine

            'Delete the TMS_ManifestLine proposed record
            sSQL &= " DELETE [MTRK] FROM [TMS_ManifestLine] AS [MTRK] " & sWhereClause & vbNewLine & vbNewLine

            'Force a print slip label print
            sSQL &= " UPDATE TMS_Manifest SET BulkSlipPrintNeededFlag = " & 1 & " WHERE ID = " & lManifestID & vbNewLine & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


End Class
