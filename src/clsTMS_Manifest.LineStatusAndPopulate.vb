' Builds and runs T-SQL that moves manifest lines (TMS_ManifestLine) and their linked planning
' rows (TMS_ConsignmentPlanning) between tracking statuses. It also fills display fields of a
' cls_TMS_Manifest from related driver, truck, depot, load type, status and vehicle type records.
' The GetSQL_ methods only produce text: they turn enum statuses into stored IDs through
' clsParamVar.GetID and guard every statement with a WHERE that accepts lines only in certain
' current statuses. The SetX methods choose a builder, add a manifest header update in front, and
' run the batch either in their own transaction or on the caller's connector. The Populate methods
' each look up one related record by ID and copy its values into underscore-prefixed manifest
' fields, sending errors to chlHandler.Err_Handler.
Imports System.Text
Imports AdvancedSearch.clsAdvancedSearch


Imports DBConnector.clsDBConnector
Imports DBStructure.clsTracking
Imports DBStructure.DBStructure_Enums
Imports DBStructure.DBStructure_Tables
Imports ICS_Security.clsSecurity
Imports ICSGrid.clsICSGrid
Imports ICS_Enums.SystemEnums
Imports ManageParameters
Imports ManageParameters.ManageParameters
Imports Multilingual.clsMulti
Imports StdGrid.clsStdGrid
Imports PrintPreview.clsPrintPreview
Imports AdvancedTextBox


Imports DevExpress.XtraRichEdit
Imports System.Drawing.Printing
Imports Pricing.clsPricing
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.Office.Utils
Imports DevExpress.XtraRichEdit.Layout
Imports SystemPublicInterface
Imports System.Drawing
Imports Newtonsoft.Json
Imports CommonLibrary.clsCommonFunctions

Partial Public Class clsTMS_Manifest
    Implements iGetDetails

#Region " Set Consignment Manifest Line Tracking Status "

    ''' <summary>
    ''' Runs the status change for one consignment. The SQL comes from the single-ID GetSQL
    ''' overload, which hands off to the list overload. If an exception is caught, no Return is
    ''' reached, so the caller gets the Boolean default False.
    ''' </summary>
    Public Shared Function SetConsignmentManifestLineTrackingStatusTo(lConsignmentID As Long,
                                                                      eNewTrackingStatus As e_TrackingStatus,
                                                                      eExpectedTrackingStatusID As e_TrackingStatus,
                                                                      eManifestType As e_ManifestType,
                                                                      typConnection As clsConnectionVars,
                                                                      Optional bUseExternalTxn As Boolean = False) As Boolean
        Try
            Dim sbSQL As New System.Text.StringBuilder

            sbSQL.AppendLine(GetSQL_SetConsignmentManifestLineTrackingStatusTo(lConsignmentID, eNewTrackingStatus, eExpectedTrackingStatusID, eManifestType, typConnection))

            If sbSQL.ToString <> "" Then
                If bUseExternalTxn Then
                    ' With bUseExternalTxn the batch goes straight to the shared connector's
                    ' ExecTransaction; otherwise CompleteTransaction runs it as a transaction of
                    ' its own.
                    Return typConnection.dbcConnector.ExecTransaction(sbSQL.ToString)
                Else
                    Return clsCommonFunctions.CompleteTransaction(typConnection, sbSQL.ToString)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                    System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' Wraps one consignment ID in a one-element list so the list overload builds the SQL. On an
    ''' exception the builder is cleared and holds only an EXEC LogCriticalError call naming this
    ''' method. A caller that executes the result then logs the failure and changes no rows.
    ''' </summary>
    Public Shared Function GetSQL_SetConsignmentManifestLineTrackingStatusTo(lConsignmentID As Long,
                                                                      eNewTrackingStatus As e_TrackingStatus,
                                                                      eExpectedTrackingStatusID As e_TrackingStatus,
                                                                      eManifestType As e_ManifestType,
                                                                      typConnection As clsConnectionVars) As String
        Dim sbSQL As New System.Text.StringBuilder
        Try
            Dim lConsignmentIdList As New List(Of Long)
            lConsignmentIdList.Add(lConsignmentID)
            sbSQL.AppendLine(GetSQL_SetConsignmentManifestLineTrackingStatusTo(lConsignmentIdList, eNewTrackingStatus, eExpectedTrackingStatusID, eManifestType, typConnection))

        Catch ex As Exception
            sbSQL.Clear.AppendLine(" EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'")
            typConnection.chlHandler.Err_Handler(
                    System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sbSQL.ToString
    End Function
    ''' <summary>
    ''' Works as a compare-and-set. It changes LineStatusID only for lines of the given manifest
    ''' type, whose consignment is in the list, and whose current status equals the expected one.
    ''' Lines already moved on or in any other status are left as they are. Example: IDs {101, 102},
    ''' expected Active, new Delivered gives "ConsignmentID IN (101,102) AND LineStatusID =
    ''' &lt;Active ID&gt;". The list needs at least one ID for the IN clause to be valid T-SQL.
    ''' </summary>
    Public Shared Function GetSQL_SetConsignmentManifestLineTrackingStatusTo(
                                                                      lstConsignmentID As List(Of Long),
                                                                      eNewTrackingStatus As e_TrackingStatus,
                                                                      eExpectedTrackingStatusID As e_TrackingStatus,
                                                                      eManifestType As e_ManifestType,
                                                                      typConnection As clsConnectionVars) As String
        Dim sbSQL As New System.Text.StringBuilder
        Try

            ' Both statuses are stored as parameter-table IDs, so each enum is resolved through
            ' the TRACKING_STATUS parameter set before it goes into the SQL.
            Dim lNewTrackingStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eNewTrackingStatus)
            Dim lExpectedTrackingStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eExpectedTrackingStatusID)
            sbSQL.AppendLine(" DECLARE @NewTrackingStatusID AS INT = " & lNewTrackingStatusID)
            sbSQL.AppendLine(" DECLARE @ExpectedTrackingStatusID AS INT = " & lExpectedTrackingStatusID)
            ' The manifest type is written as the enum's numeric value, not resolved through the
            ' parameter table, so the ManifestType column is compared against the raw enum number.
            sbSQL.AppendLine(" DECLARE @ManifestTypeEnum AS INT = " & eManifestType)
            sbSQL.AppendLine(" UPDATE TMS_ManifestLine ")
            sbSQL.AppendLine(" SET LineStatusID = @NewTrackingStatusID ")
            sbSQL.AppendLine(" WHERE ")
            sbSQL.AppendLine(" ManifestType = @ManifestTypeEnum ")
            sbSQL.AppendLine(" AND ConsignmentID IN (" & String.Join(",", lstConsignmentID) & ") ")
            sbSQL.AppendLine(" AND LineStatusID = @ExpectedTrackingStatusID ")
            sbSQL.Append(" ; ")

        Catch ex As Exception
            ' Unlike the single-ID overload, this catch appends the log call after whatever SQL
            ' was already built instead of replacing it.
            sbSQL.AppendLine(" EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'")
            typConnection.chlHandler.Err_Handler(
                    System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sbSQL.ToString
    End Function

#End Region

#Region " Get SQL - Set Manifest Lines to Not Delivered "
    ''' <summary>
    ''' Produces three statements that share one WHERE clause. The first deletes the onward planning
    ''' row the line points to through NextPlanningID. The second resets the previous planning row
    ''' (PrevPlanningID) to Not Delivered. The third marks the manifest line OnManifestNDel. The
    ''' order matters: the planning statements find their rows by joining through the line's current
    ''' LineStatusID. If the line were updated first, OnManifestNDel would not be an accepted status
    ''' and both joins would match nothing.
    ''' </summary>
    Public Shared Function GetSQL_SetManifestLineToNotDelivered(lstManifestLineID As List(Of Long), typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            Dim strNewTrackStatusID As String = ""
            Dim strNewManTrackStatusID As String = ""
            Dim strWhere As String = ""

            strNewTrackStatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.NotDelivered)
            strNewManTrackStatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.OnManifestNDel)

            ' strWhere limits every statement to the given line IDs, for example {5, 9} gives
            ' "MTRK.ID IN (5,9)". It also limits them to lines currently Active, PickedUpEmpty or
            ' OnManifestReturning. A line already marked OnManifestNDel therefore no longer
            ' matches, and a second call for it changes nothing.
            strWhere = " WHERE " & vbNewLine
            strWhere &= " MTRK.ID IN (" & String.Join(",", lstManifestLineID) & ")" & vbNewLine
            strWhere &= " AND " & vbNewLine
            'Accept only if the line is in any of these status. Other not allow
            strWhere &= " MTRK.LineStatusID IN (" & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Active)
            strWhere &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.PickedUpEmpty)
            strWhere &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.OnManifestReturning) & ")"

            '----------- Delete transaction --------------------------------------
            strSQL &= " DELETE "
            ' Deletes the planning row that the line's NextPlanningID refers to, so the onward
            ' movement planned for this line is removed.
            strSQL &= "   [NXT] " & vbNewLine
            strSQL &= "   FROM [TMS_ConsignmentPlanning] AS [NXT] " & vbNewLine
            strSQL &= "   INNER JOIN [TMS_ManifestLine] AS [MTRK] " & vbNewLine
            strSQL &= "       ON NXT.ID = MTRK.NextPlanningID " & vbNewLine
            strSQL &= strWhere & " " & vbNewLine
            'The previous movement is set to Not Delivered instead of being deleted, so that the consignment is shown as back at the last depot
            strSQL &= " UPDATE "
            strSQL &= "   [PREV] "
            strSQL &= " SET " & vbNewLine
            ' On the previous planning row, OutActualFlag becomes 0, InActualFlag 1 and
            ' InProposedFlag 0. StatusID is set to the Not Delivered ID resolved above.
            strSQL &= "    PREV.[OutActualFlag]   = 0 " & vbNewLine
            strSQL &= "   ,PREV.[InActualFlag]   = 1 " & vbNewLine
            strSQL &= "   ,PREV.[InProposedFlag]   = 0 " & vbNewLine
            strSQL &= "   ,[StatusID]              = " & strNewTrackStatusID & vbNewLine
            strSQL &= "   ,PREV.[LastMovementDate]  = getdate() " & vbNewLine
            strSQL &= "   FROM [TMS_ConsignmentPlanning] AS [PREV] " & vbNewLine
            strSQL &= "   INNER JOIN [TMS_ManifestLine] AS [MTRK] " & vbNewLine
            strSQL &= "       ON PREV.ID = MTRK.PrevPlanningID " & vbNewLine
            strSQL &= strWhere & ";" & vbNewLine & vbNewLine

            ' The manifest line is updated last so that the two planning statements above can
            ' still match it by its old status.
            strSQL &= " UPDATE "
            strSQL &= "   [MTRK] "
            strSQL &= " SET " & vbNewLine
            strSQL &= "    [LineStatusID]   = " & strNewManTrackStatusID & vbNewLine
            strSQL &= "   ,[LastMovementDate]   = getdate() " & vbNewLine
            strSQL &= "   FROM [TMS_ManifestLine] AS [MTRK] " & vbNewLine
            strSQL &= strWhere & ";" & vbNewLine & vbNewLine

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(
                    System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return strSQL

    End Function

#End Region

#Region " Get SQL - Set Manifest Lines to Unable to Pickup "
    ''' <summary>
    ''' Resets a pickup that could not be done. The previous planning row goes back to Scheduled
    ''' with both Out flags cleared, and the manifest line becomes OnManifestUTP. Unlike Not
    ''' Delivered and Returning, no onward planning row is deleted. As in the other builders, the
    ''' line update comes last because both statements select rows through the line's current
    ''' status.
    ''' </summary>
    Public Shared Function GetSQL_SetManifestLineToUnableToPickup(lstManifestLineID As List(Of Long), typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            Dim strNewTrackStatusID As String = ""
            Dim strNewManTrackStatusID As String = ""
            Dim strWhere As String = ""
            Dim strLineStatus As String = ""
            Dim strNewStatus As String = ""

            ' The Scheduled ID is used twice: as one of the accepted current line statuses in
            ' strWhere and as the new StatusID written to the previous planning row.
            strNewTrackStatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Scheduled)
            strLineStatus = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.UnableToPickup)
            strNewStatus = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.PickupInProgress)
            strNewManTrackStatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.OnManifestUTP)

            strWhere = " WHERE " & vbNewLine
            strWhere &= " MTRK.ID IN (" & String.Join(",", lstManifestLineID) & ")" & vbNewLine
            strWhere &= " AND " & vbNewLine
            'Accept only if the line is in any of these status. Other not allow
            strWhere &= " MTRK.LineStatusID IN (" & strNewTrackStatusID & ", " & strLineStatus & ", " & strNewStatus & ")"

            strSQL &= " UPDATE "
            strSQL &= "   [PREV] "
            strSQL &= " SET " & vbNewLine
            strSQL &= "    PREV.[OutActualFlag]   = 0 " & vbNewLine
            strSQL &= "   ,PREV.[OutProposedFlag] = 0 " & vbNewLine
            strSQL &= "   ,[StatusID]              = " & strNewTrackStatusID & vbNewLine
            strSQL &= "   ,PREV.[LastMovementDate]  = getdate() " & vbNewLine
            strSQL &= "   FROM [TMS_ConsignmentPlanning] AS [PREV] " & vbNewLine
            strSQL &= "   INNER JOIN [TMS_ManifestLine] AS [MTRK] " & vbNewLine
            strSQL &= "       ON PREV.ID = MTRK.PrevPlanningID " & vbNewLine
            strSQL &= strWhere & ";" & vbNewLine & vbNewLine

            strSQL &= " UPDATE "
            strSQL &= "   [MTRK] "
            strSQL &= " SET " & vbNewLine
            strSQL &= "    [LineStatusID]   = " & strNewManTrackStatusID & vbNewLine
            strSQL &= "   ,[LastMovementDate]   = getdate() " & vbNewLine
            strSQL &= "   FROM [TMS_ManifestLine] AS [MTRK] " & vbNewLine
            strSQL &= strWhere & ";" & vbNewLine & vbNewLine

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(
                    System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return strSQL

    End Function

#End Region

#Region " Get SQL - Set Manifest Lines to Returning "
    ''' <summary>
    ''' Sends lines back. The onward planning row is deleted, and the previous planning row gets
    ''' InActualFlag 0, InProposedFlag 1 and the Returning status. The manifest line becomes
    ''' OnManifestReturning. Only Active and PickedUpEmpty lines are accepted, so a line already
    ''' returning is not matched again. The Not Delivered builder does accept OnManifestReturning,
    ''' so a returning line can still be set to Not Delivered later.
    ''' </summary>
    Public Shared Function GetSQL_SetManifestLineToReturning(lstManifestLineID As List(Of Long), typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            Dim strNewTrackStatusID As String = ""
            Dim strNewManTrackStatusID As String = ""
            Dim strWhere As String = ""

            strNewTrackStatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Returning)
            strNewManTrackStatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.OnManifestReturning)

            strWhere = " WHERE " & vbNewLine
            strWhere &= " MTRK.ID IN (" & String.Join(",", lstManifestLineID) & ")" & vbNewLine
            strWhere &= " AND " & vbNewLine
            'Accept only if the line is in any of these status. Other not allow
            strWhere &= " MTRK.LineStatusID IN (" & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Active)
            strWhere &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.PickedUpEmpty) & ")"
            '----------- Delete transaction --------------------------------------
            strSQL &= " DELETE "
            strSQL &= "   [NXT] " & vbNewLine
            strSQL &= "   FROM [TMS_ConsignmentPlanning] AS [NXT] " & vbNewLine
            strSQL &= "   INNER JOIN [TMS_ManifestLine] AS [MTRK] " & vbNewLine
            strSQL &= "       ON NXT.ID = MTRK.NextPlanningID " & vbNewLine
            strSQL &= strWhere & " " & vbNewLine

            strSQL &= " UPDATE "
            strSQL &= "   [PREV] "
            strSQL &= " SET " & vbNewLine
            ' The In flags are set the opposite way to Not Delivered: InActualFlag is cleared and
            ' InProposedFlag is set, instead of InActualFlag set and InProposedFlag cleared.
            strSQL &= "    PREV.[InActualFlag]   = 0 " & vbNewLine
            strSQL &= "   ,PREV.[InProposedFlag]   = 1 " & vbNewLine
            strSQL &= "   ,[StatusID]              = " & strNewTrackStatusID & vbNewLine
            strSQL &= "   ,PREV.[LastMovementDate]  = getdate() " & vbNewLine
            strSQL &= "   FROM [TMS_ConsignmentPlanning] AS [PREV] " & vbNewLine
            strSQL &= "   INNER JOIN [TMS_ManifestLine] AS [MTRK] " & vbNewLine
            strSQL &= "       ON PREV.ID = MTRK.PrevPlanningID " & vbNewLine
            strSQL &= strWhere & ";" & vbNewLine & vbNewLine

            strSQL &= " UPDATE "
            strSQL &= "   [MTRK] "
            strSQL &= " SET " & vbNewLine
            strSQL &= "    [LineStatusID]   = " & strNewManTrackStatusID & vbNewLine
            strSQL &= "   ,[LastMovementDate]   = getdate() " & vbNewLine
            strSQL &= "   FROM [TMS_ManifestLine] AS [MTRK] " & vbNewLine
            strSQL &= strWhere & ";" & vbNewLine & vbNewLine

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(
                    System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return strSQL

    End Function

#End Region

    ''' <summary>
    ''' Single-line entry point: wraps the tracking ID in a one-element list and passes every other
    ''' argument unchanged to the list overload.
    ''' </summary>
    Public Shared Function SetManifestLineTo(
                                                lTrackingID As Long,
                                                eTrackingStatus As e_TrackingStatus,
                                                typTrackingParams As clsTrackingParams,
                                                lFreightTypeID As Long,
                                                typConnection As clsConnectionVars,
                                                Optional bWithInTransaction As Boolean = False,
                                                Optional lOverrideDepotID As Long = 0
                                            ) As Boolean
        Try
            Return SetManifestLineTo(New List(Of Long) From {lTrackingID},
                                     eTrackingStatus, typTrackingParams, lFreightTypeID,
                                     typConnection, bWithInTransaction, lOverrideDepotID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                    Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Dispatches a status change for a set of manifest lines. It picks the SQL builder for
    ''' eTrackingStatus and puts a header update in front. If the builder returned text, it runs the
    ''' combined batch. Statuses in the last Case, and any status not listed, leave strSQL empty.
    ''' Then nothing runs, not even the header, and the function falls through to False.
    ''' </summary>
    Public Shared Function SetManifestLineTo(
                                                lstTrackingID As List(Of Long),
                                                eTrackingStatus As e_TrackingStatus,
                                                typTrackingParams As clsTrackingParams,
                                                lFreightTypeID As Long,
                                                typConnection As clsConnectionVars,
                                                Optional bWithinTransaction As Boolean = False,
                                                Optional lOverrideDepotID As Long = 0
                                            ) As Boolean
        Try
            Dim strSQL As String = ""
            Dim strHeaderSQL As String = ""
            Dim strWhereTrack As String = ""

            ' The line IDs become one comma list used by the header, for example {12, 15} gives
            ' "12,15".
            strWhereTrack = String.Join(",", lstTrackingID)

            ' Every manifest that owns at least one of the lines gets its LastUpdated time and
            ' UpdatedByID stamped with the current user. UpdatedByID comes from chlHandler.UserID.
            strHeaderSQL = "Update TMS_Manifest set LastUpdated = GETDATE(), UpdatedByID = " & typConnection.chlHandler.UserID

            strHeaderSQL &= " FROM TMS_Manifest " & vbNewLine
            ' DISTINCT reduces the lines to their owning manifest IDs, so a manifest with several
            ' of the listed lines is joined, and stamped, only once.
            strHeaderSQL &= " INNER JOIN ( Select DISTINCT ManifestID FROM TMS_ManifestLine WHERE ID IN (" & strWhereTrack & ")" & vbNewLine
            strHeaderSQL &= ") AS MFL ON MFL.ManifestID = TMS_Manifest.ID" & vbNewLine


            Select Case eTrackingStatus
                ' PickedUp and Active share the same builder. lOverrideDepotID reaches only this
                ' branch and the Completed/POD_Required branch.
                Case e_TrackingStatus.PickedUp, e_TrackingStatus.Active
                    strSQL = GetSQL_SetManifestLineToActive(lstTrackingID, typTrackingParams, typConnection, lOverrideDepotID) & vbNewLine & vbNewLine

                Case e_TrackingStatus.CollectedEmpty, e_TrackingStatus.PickedUpEmpty
                    ' CollectedEmpty and PickedUpEmpty use the container-specific builder, which
                    ' receives no tracking parameters and no depot override.
                    strSQL = GetSQL_SetManifestContainerLineToActive(lstTrackingID, typConnection) & vbNewLine & vbNewLine

                Case e_TrackingStatus.Completed, e_TrackingStatus.POD_Required
                    ' For Completed and POD_Required, the accepted prior statuses are the Active
                    ' and PickedUp IDs taken from typTrackingParams. The Delivered, POD_Required
                    ' and Returning IDs looked up here are added to them, and the whole list goes
                    ' to the generic builder with the freight type.
                    Dim lstPrevTrackID As New List(Of Long)(
                        {typTrackingParams.ActiveStatusID,
                         typTrackingParams.PickedUpStatusID})

                    lstPrevTrackID.Add(clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Delivered))
                    lstPrevTrackID.Add(clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.POD_Required))
                    lstPrevTrackID.Add(clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Returning))

                    strSQL = GetSQL_SetManifestLineTo(lstTrackingID, eTrackingStatus, lstPrevTrackID, lFreightTypeID, typConnection, lOverrideDepotID)
                Case e_TrackingStatus.NotDelivered
                    strSQL = GetSQL_SetManifestLineToNotDelivered(lstTrackingID, typConnection)
                Case e_TrackingStatus.UnableToPickup
                    strSQL = GetSQL_SetManifestLineToUnableToPickup(lstTrackingID, typConnection)
                Case e_TrackingStatus.Returning
                    strSQL = GetSQL_SetManifestLineToReturning(lstTrackingID, typConnection)
                ' These statuses are listed on purpose with no action. strSQL stays empty for
                ' them, so no SQL is sent.
                Case e_TrackingStatus.Delivered, e_TrackingStatus.Confirmed, e_TrackingStatus.Scheduled,
                     e_TrackingStatus.PickupInProgress, e_TrackingStatus.PickupEmpty, e_TrackingStatus.PickupEmptyInProgress
            End Select
            ' The header is added only when a builder returned text. A builder that failed returns
            ' an EXEC LogCriticalError call, which is not empty, so the header still runs together
            ' with the log call.
            If strSQL <> "" Then
                strSQL = strHeaderSQL & strSQL
                ' Without bWithinTransaction the batch runs in its own transaction through
                ' CompleteTransaction. With it, the batch goes to the connector's ExecSQL. This
                ' differs from the consignment method above, which uses ExecTransaction in that
                ' case.
                If bWithinTransaction = False Then
                    Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
                Else
                    Return typConnection.dbcConnector.ExecSQL(strSQL)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                    Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Function
    ''' <summary>
    ''' Requires DriverID to be set on the manifest. It loads that driver row and copies the
    ''' employee number into _DriverNo and the name into _DriverName.
    ''' </summary>
    Public Shared Sub PopulateDriver(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars)
        Try
            Dim strSQL As String = ""

            strSQL = clsDriver.GetSQL_TMS_Driver("WHERE ID = " & typManifest.DriverID, typConnection)

            With clsDriver.Populate_TMS_Driver(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
                typManifest._DriverNo = .EmployeeNo
                typManifest._DriverName = .Name
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                    Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Loads the fleet row for TruckID and copies its fleet number, registration, weight capacity
    ''' and looked-up texts into the truck fields. It makes two more lookups: the vehicle type for
    ''' its description and the LICENSE_TYPE parameter for the licence text. If one of them throws,
    ''' fields set before it keep their new values and later ones are left as they were.
    ''' </summary>
    Public Shared Sub PopulateTruck(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars)
        Try
            Dim strSQL As String = ""
            Dim strLicName As String = ""
            Dim typTruck As cls_Fleet

            strSQL = clsFleet.GetSQL_Fleet("WHERE ID = " & typManifest.TruckID, typConnection)

            typTruck = clsFleet.Populate_Fleet(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            typManifest._TruckCode = typTruck.FleetNo

            ' The registration number fills both _TruckDescription and _TruckRegistrationNo.
            typManifest._TruckDescription = typTruck.RegistrationNo
            typManifest._TruckRegistrationNo = typTruck.RegistrationNo
            typManifest._TruckVehicleType = clsVehicleType.GetTMS_VehicleType(typTruck.VehicleTypeID, typConnection).Description

            ' The licence type is looked up by its ID (SearchParam_Types.ID) in the LICENSE_TYPE
            ' parameters, and the returned text is stored as the required licence type.
            strLicName = typConnection.prmParameters.GetParamID("LICENSE_TYPE", SearchParam_Types.ID, typTruck.LicenseTypeRequiredID)

            typManifest._TruckLicenceTypeRequired = strLicName
            typManifest._TruckWeightCapacity = typTruck.WeightCapacity

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                    Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub
    ''' <summary>
    ''' FromDepotID 0 means no origin. Code and description are blanked and no query runs. Otherwise
    ''' FromLocationType decides which table the ID belongs to: depot, pickup area or
    ''' sender/receiver. For depots and senders/receivers the Name becomes the description; for
    ''' pickup areas the Description does. A location type not listed leaves both fields unchanged.
    ''' </summary>
    Public Shared Sub PopulateFromDepot(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars)
        Try
            Dim strSQL As String = ""

            If typManifest.FromDepotID = 0 Then
                typManifest._FromDepotCode = ""
                typManifest._FromDepotDescription = ""
                Exit Sub
            End If

            Select Case typManifest.FromLocationType
                Case e_LocationType.Depot
                    strSQL = clsTMS_Depot.GetSQL_TMS_Depot("WHERE ID = " & typManifest.FromDepotID, typConnection)

                    With clsTMS_Depot.Populate_TMS_Depot(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
                        typManifest._FromDepotCode = .Code
                        typManifest._FromDepotDescription = .Name
                    End With
                Case e_LocationType.PickupArea
                    strSQL = clsPickupDeliveryArea.GetSQL_PickupDeliveryArea(" WHERE ID = " & typManifest.FromDepotID, typConnection)
                    With clsPickupDeliveryArea.Populate_PickupDeliveryArea(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
                        typManifest._FromDepotCode = .Code
                        typManifest._FromDepotDescription = .Description
                    End With
                Case e_LocationType.SenderReceiver
                    strSQL = clsSenderReceiver.GetSQL_SenderReceiver(" WHERE ID = " & typManifest.FromDepotID, typConnection)
                    With clsSenderReceiver.Populate_SenderReceiver(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
                        typManifest._FromDepotCode = .Code
                        typManifest._FromDepotDescription = .Name
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                    Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same as PopulateFromDepot but for the destination: ToDepotID 0 blanks the fields, and
    ''' ToLocationType chooses among depot, pickup area and sender/receiver.
    ''' </summary>
    Public Shared Sub PopulateToDepot(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars)
        Try
            Dim strSQL As String = ""

            If typManifest.ToDepotID = 0 Then
                typManifest._ToDepotCode = ""
                typManifest._ToDepotDescription = ""
                Exit Sub
            End If

            Select Case typManifest.ToLocationType
                Case e_LocationType.Depot
                    strSQL = clsTMS_Depot.GetSQL_TMS_Depot("WHERE ID = " & typManifest.ToDepotID, typConnection)

                    With clsTMS_Depot.Populate_TMS_Depot(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
                        typManifest._ToDepotCode = .Code
                        typManifest._ToDepotDescription = .Name
                    End With
                Case e_LocationType.PickupArea
                    strSQL = clsPickupDeliveryArea.GetSQL_PickupDeliveryArea(" WHERE ID = " & typManifest.ToDepotID, typConnection)
                    With clsPickupDeliveryArea.Populate_PickupDeliveryArea(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
                        typManifest._ToDepotCode = .Code
                        typManifest._ToDepotDescription = .Description
                    End With
                Case e_LocationType.SenderReceiver
                    strSQL = clsSenderReceiver.GetSQL_SenderReceiver(" WHERE ID = " & typManifest.ToDepotID, typConnection)

                    With clsSenderReceiver.Populate_SenderReceiver(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
                        typManifest._ToDepotCode = .Code
                        typManifest._ToDepotDescription = .Name
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                    Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Load types are parameter entries, so one GetParamClass call on LOAD_TYPE with LoadTypeID
    ''' supplies both the code and the description.
    ''' </summary>
    Public Shared Sub PopulateLoadType(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars)
        Try
            Dim typType As cls_Param

            typType = typConnection.prmParameters.GetParamClass("LOAD_TYPE", typManifest.LoadTypeID)

            typManifest._LoadTypeCode = typType.Code
            typManifest._LoadTypeDescription = typType.Description

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                    Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads three values of the same MANIFEST_STATUS entry for StatusID. The other arguments stay
    ''' the same and only the last one changes: 1 for the code, 2 for the description, 4 for the
    ''' numeric value.
    ''' </summary>
    Public Shared Sub PopulateStatus(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars)
        Try
            typManifest._StatusCode = clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", 6, typManifest.StatusID, 1)
            typManifest._StatusDescription = clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", 6, typManifest.StatusID, 2)
            ' Val turns the stored text into a number; text that does not start with a number
            ' gives 0. The same value is copied to _PrevStatusNumeric, so the two fields are equal
            ' right after population.
            typManifest._StatusNumeric = Val(clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", 6, typManifest.StatusID, 4).ToString)
            typManifest._PrevStatusNumeric = typManifest._StatusNumeric

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                    Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the vehicle type for VehicleTypeID through clsVehicleType and copies its Code and
    ''' Description into the manifest's vehicle type fields.
    ''' </summary>
    Public Shared Sub PopulateVehicleType(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars)
        Try
            Dim typTruck As cls_TMS_VehicleType

            typTruck = clsVehicleType.GetTMS_VehicleType(typManifest.VehicleTypeID, typConnection)
            typManifest._VehicleTypeCode = typTruck.Code

            typManifest._VehicleTypeDescription = typTruck.Description

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                    Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

End Class
