' Builds T-SQL batch text that takes consignment tracking lines off manifests, activates them onto
' manifests, and sets manifest status fields; every method returns a string for the caller to run
' and executes nothing itself. Each removal method emits the same four steps in the same order:
' delete the manifest line that follows from this line's next planning record, delete that
' planning record, reopen the previous planning record, then delete the line itself. The order
' matters because each later step finds its rows by joining through the line that the last step
' removes. GetSQL_SetManifestLineToActive builds one WHERE clause on alias MTRK and hands it to
' GetSQL_MainManifestLinesToActive, which appends it to each statement it writes. On an exception,
' every method except GetSQL_SetSubManifestStatus returns an EXEC LogCriticalError call naming
' itself and reports the error through the connection's handler.
Imports DBConnector.DBConnection
Imports ICS_Enums.clsEnums
Imports DBConnector
Imports System.Data.SqlClient
Imports ICS_Security.clsSecuritySequence
Imports ManageParameters.clsManageParameters
Imports ManageParameters.ReturnTypes

Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>Returns a SQL statement to remove a consignment line from it's current manifest. This will work for pickup/delivery/active/ready manifests</summary>
    ''' <param name="lManifestLineID">The manifest line ID of the consignment to remove from the manifest</param>
    Public Shared Function GetSQL_RemoveActiveTrackingFromManifest(lManifestLineID As Long, lManifestFleetID As Long, eManifestType As e_ManifestType, typTrackingParams As clsTrackingParams, typConnection As clsConnectionVars) As String
        ' The statements are appended in order to this one string, so the caller gets a single
        ' batch.
        Dim sSQL As String = ""
        Dim lstIDs As New List(Of Long)

        Try
            Dim lNewStatusID As Long
            Dim typManifestLine As cls_TMS_ManifestLine
            ' The line is loaded while it still exists, before the returned SQL deletes it.
            typManifestLine = clsManifestLine.GetTMS_ManifestLine(lManifestLineID, typConnection)

            lstIDs.Add(typManifestLine.PrevPlanningID)

            ' A Pickup manifest sends the previous planning record back to the pickup status.
            ' Every other type, delivery included, sends it back to the ready status.
            Select Case eManifestType
                Case e_ManifestType.Pickup
                    lNewStatusID = typTrackingParams.PickupStatusID
                Case Else
                    lNewStatusID = typTrackingParams.ReadyStatusID
            End Select

            'remove from the active manifest
            'Remove the next tracking line
            sSQL &= " DELETE "
            ' This deletes the manifest line whose PrevPlanningID equals this line's
            ' NextPlanningID. It has to run before the next statement deletes that planning
            ' record. If the line was never activated, the join matches nothing and nothing is
            ' deleted.
            sSQL &= "   [ManifestLine_NXT] "
            sSQL &= " FROM "
            sSQL &= "    [TMS_ManifestLine] AS [ManifestLine] " & vbNewLine
            sSQL &= " INNER JOIN TMS_ManifestLine AS ManifestLine_NXT ON ManifestLine_NXT.PrevPlanningID = ManifestLine.NextPlanningID "
            sSQL &= " WHERE ManifestLine.ID = " & lManifestLineID & ";" & vbNewLine & vbNewLine

            ' This removes the planning record that activation created for this line, which is
            ' found through the line's NextPlanningID.
            sSQL &= " DELETE "
            sSQL &= "   [TMS_ConsignmentPlanning] "
            sSQL &= " FROM "
            sSQL &= "    [TMS_ManifestLine] AS [ManifestLine] " & vbNewLine
            sSQL &= " INNER JOIN TMS_ConsignmentPlanning AS Planning ON Planning.ID = ManifestLine.NextPlanningID " & vbNewLine
            sSQL &= " WHERE ManifestLine.ID = " & lManifestLineID & ";" & vbNewLine & vbNewLine

            'Reset the tracking line that we have taken it off the active manifest
            sSQL &= " UPDATE "
            ' The previous planning record is reopened: its outgoing actual flag is cleared and
            ' its movement date is stamped.
            sSQL &= "   [PRV] "
            sSQL &= " SET " & vbNewLine
            sSQL &= "    PRV.[OutActualFlag]   = " & 0 & vbNewLine
            sSQL &= "   ,PRV.[LastMovementDate]   = getdate() " & vbNewLine
            ' The status assignment is added only when the chosen ID is positive. For example, a
            ' delivery manifest with ReadyStatusID 0 leaves the previous record's StatusID
            ' unchanged.
            If lNewStatusID > 0 Then sSQL &= "    ,PRV.[StatusID] = " & lNewStatusID
            sSQL &= " FROM [TMS_ConsignmentPlanning] AS [PRV] "
            sSQL &= " INNER JOIN [TMS_ManifestLine] AS [MTRK] ON PRV.ID = MTRK.PrevPlanningID "
            sSQL &= " WHERE MTRK.ID = " & lManifestLineID & vbNewLine

            ' The line itself goes last, because each earlier statement joins on MTRK.ID or on
            ' this line's planning IDs.
            sSQL &= " DELETE [MTRK] "
            sSQL &= " FROM [TMS_ManifestLine] AS [MTRK] "
            sSQL &= " WHERE MTRK.ID = " & lManifestLineID & vbNewLine

        Catch ex As Exception
            ' The caller still receives runnable text: on failure, it logs the method name in the
            ' database instead of running a partial batch.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>Returns a SQL statement to remove completed consignment lines from the manifest</summary>
    ''' <param name="lstManifestLineID">The manifest line ID of the consignments to remove from the manifest</param>
    Public Shared Function GetSQL_RemoveCompletedTrackingFromManifest(lstManifestLineID As List(Of Long), typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            Dim sThisIDList As String = ""
            ' The IDs become one comma-separated list that is reused by every IN clause below. The
            ' list must hold at least one ID for those clauses to be valid SQL.
            sThisIDList = String.Join(",", lstManifestLineID)

            'Decrease the item total
            sSQL &= " UPDATE [MFlt] "
            ' The fleet's running totals drop by the totals that the derived table below computes
            ' for each ManifestFleetID. For example, two removed lines on fleet 5 weighing 100 and
            ' 40 give TotalWeight 140 and TotalConsignments 2, so fleet 5 loses 140 weight and 2
            ' consignments.
            sSQL &= " SET " & vbNewLine
            sSQL &= "   [Weight] = [Weight] - ItemTotals.[TotalWeight] " & vbNewLine
            sSQL &= " , [Cubic] = [Cubic] - ItemTotals.[TotalCubic] " & vbNewLine
            sSQL &= " , [Items] = [Items] - ItemTotals.[TotalItems] " & vbNewLine
            sSQL &= " , [Pallets] = [Pallets] - ItemTotals.[TotalPallets] " & vbNewLine
            sSQL &= " , [PalletSpaces] = [PalletSpaces] - ItemTotals.[TotalPalletSpaces] " & vbNewLine
            sSQL &= " , [Consignments] = [Consignments] - ItemTotals.[TotalConsignments] " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= " (SELECT " & " " & vbNewLine
            ' Each figure comes from the item line when the removed line has a CNItemLineID above
            ' zero, and from the consignment line otherwise. The joins below fetch both tables
            ' through the next line's IDs.
            sSQL &= "       SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Weight ELSE TMS_ConsignmentLine.Weight END) AS [TotalWeight] " & vbNewLine
            sSQL &= "     , SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Cubic ELSE TMS_ConsignmentLine.Cubic END) AS [TotalCubic] " & vbNewLine
            sSQL &= "     , SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Items ELSE TMS_ConsignmentLine.Items END) AS [TotalItems] " & vbNewLine
            sSQL &= "     , SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Pallets ELSE TMS_ConsignmentLine.Pallets END) AS [TotalPallets] " & vbNewLine
            sSQL &= "     , SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.PalletSpaces ELSE TMS_ConsignmentLine.PalletSpaces END) AS [TotalPalletSpaces] " & vbNewLine
            ' Counting distinct removed line IDs makes a line that joins to several consignment
            ' lines count as one consignment.
            sSQL &= "     , COUNT(DISTINCT ManifestLine.ID) AS [TotalConsignments] " & vbNewLine
            sSQL &= "     , ManifestLine.ManifestFleetID "
            sSQL &= "   FROM " & vbNewLine
            sSQL &= "       [TMS_ManifestLine] AS [ManifestLine] " & vbNewLine
            ' The inner join to the next line means that only removed lines that were activated
            ' add to the totals.
            sSQL &= "   INNER JOIN TMS_ManifestLine AS ManifestLine_NXT ON ManifestLine_NXT.PrevPlanningID = ManifestLine.NextPlanningID "
            ' Consignment lines are joined only when the next line has CNItemLineID 0. Item lines
            ' are matched by ID, so for each row at most one of these joins supplies values.
            sSQL &= "   LEFT JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ConsignmentID = ManifestLine_NXT.ConsignmentID AND ManifestLine_NXT.CNItemLineID = 0 " & vbNewLine
            sSQL &= "   LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = ManifestLine_NXT.CNItemLineID " & vbNewLine
            ' Lines with no fleet (ManifestFleetID 0 or below) are left out, so they never change
            ' any fleet's totals.
            sSQL &= "   WHERE [ManifestLine].ID IN(" & sThisIDList & ") AND ManifestLine.ManifestFleetID > 0 " & vbNewLine
            sSQL &= "   GROUP BY ManifestLine.ManifestFleetID " & vbNewLine
            sSQL &= " ) AS ItemTotals " & vbNewLine
            ' The fleet row is the update target, matched to each group's ManifestFleetID.
            sSQL &= " LEFT JOIN [TMS_ManifestFleet] AS [MFlt] ON [MFlt].[ID] = ItemTotals.ManifestFleetID AND ItemTotals.ManifestFleetID > 0 " & vbNewLine

            'Remove the next tracking lines
            sSQL &= " DELETE "
            ' This delete runs after the totals update, because that update reads the very next
            ' lines removed here.
            sSQL &= "   [ManifestLine_NXT] "
            sSQL &= " FROM "
            sSQL &= "    [TMS_ManifestLine] AS [ManifestLine] " & vbNewLine
            sSQL &= " INNER JOIN TMS_ManifestLine AS ManifestLine_NXT ON ManifestLine_NXT.PrevPlanningID = ManifestLine.NextPlanningID "
            sSQL &= " WHERE ManifestLine.ID IN(" & sThisIDList & ");" & vbNewLine & vbNewLine

            sSQL &= " DELETE "
            ' This removes the planning records that the removed lines moved their consignments
            ' into.
            sSQL &= "   [TMS_ConsignmentPlanning] "
            sSQL &= " FROM "
            sSQL &= "    [TMS_ManifestLine] AS [ManifestLine] " & vbNewLine
            sSQL &= " INNER JOIN TMS_ConsignmentPlanning AS Planning ON Planning.ID = ManifestLine.NextPlanningID " & vbNewLine
            sSQL &= " WHERE ManifestLine.ID IN(" & sThisIDList & ");" & vbNewLine & vbNewLine

            'Reset the tracking line that we have taken it off the active manifest
            sSQL &= " UPDATE "
            ' As in the single-line removal, the previous planning record is reopened. Here,
            ' though, its status depends on its location type and not on the manifest type.
            sSQL &= "   [PRV] "
            sSQL &= " SET " & vbNewLine
            sSQL &= "    PRV.[OutActualFlag]   = " & 0 & vbNewLine
            sSQL &= "   ,PRV.[LastMovementDate]   = getdate() " & vbNewLine
            ' The parameter lookups run while the SQL is being built, and their values are
            ' inserted as literals. A record whose LocationReferenceTypeID equals
            ' TRACKING_LOCATION code 1 gets TRACKING_STATUS code 1, and any other record gets
            ' TRACKING_STATUS code 3.
            sSQL &= "   ,PRV.[StatusID] = CASE WHEN PRV.LocationReferenceTypeID = " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 1, ReturnTypes.Value, False) & " THEN " & vbNewLine
            sSQL &= "           " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 1, ReturnTypes.Value, False) & vbNewLine
            sSQL &= "   ELSE " & vbNewLine
            sSQL &= "           " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 3, ReturnTypes.Value, False) & vbNewLine
            sSQL &= "   END" & vbNewLine
            sSQL &= " FROM [TMS_ConsignmentPlanning] AS [PRV] "
            sSQL &= " INNER JOIN [TMS_ManifestLine] AS [MTRK] ON PRV.ID = MTRK.PrevPlanningID "
            sSQL &= " WHERE MTRK.ID IN(" & sThisIDList & ") " & vbNewLine

            sSQL &= " DELETE [MTRK] "
            ' The removed lines are deleted last, after every statement that joins through them.
            sSQL &= " FROM [TMS_ManifestLine] AS [MTRK] "
            sSQL &= " WHERE MTRK.ID IN(" & sThisIDList & ") " & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>Returns a SQL statement to remove consignment lines to remove that are in any status from a manifest</summary>
    ''' <param name="lstManifestLineID">The manifest line ID of the consignments to remove from the manifest</param>
    Public Shared Function GetSQL_RemoveAnyStatusTrackingFromManifest(lstManifestLineID As List(Of Long), lManifestFleetID As Long, typTrackingParams As clsTrackingParams, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            Dim sThisIDList As String = ""
            ' The same comma list feeds each IN clause, so an empty list yields invalid SQL.
            sThisIDList = String.Join(",", lstManifestLineID)

            'remove from the active manifest
            'Remove the next tracking lines
            sSQL &= " DELETE "
            ' The cleanup is the same as in the other removals: the following line goes first,
            ' then its planning record, while this line still exists to join through.
            sSQL &= "   [ManifestLine_NXT] "
            sSQL &= " FROM "
            sSQL &= "    [TMS_ManifestLine] AS [ManifestLine] " & vbNewLine
            sSQL &= " INNER JOIN TMS_ManifestLine AS ManifestLine_NXT ON ManifestLine_NXT.PrevPlanningID = ManifestLine.NextPlanningID "
            sSQL &= " WHERE ManifestLine.ID IN(" & sThisIDList & ");" & vbNewLine & vbNewLine

            sSQL &= " DELETE "
            sSQL &= "   [TMS_ConsignmentPlanning] "
            sSQL &= " FROM "
            sSQL &= "    [TMS_ManifestLine] AS [ManifestLine] " & vbNewLine
            sSQL &= " INNER JOIN TMS_ConsignmentPlanning AS Planning ON Planning.ID = ManifestLine.NextPlanningID " & vbNewLine
            sSQL &= " WHERE ManifestLine.ID IN(" & sThisIDList & ");" & vbNewLine & vbNewLine

            'Reset the tracking line that we have taken it off the active manifest
            sSQL &= " UPDATE "
            sSQL &= "   [PRV] "
            sSQL &= " SET " & vbNewLine
            sSQL &= "    PRV.[OutActualFlag]   = " & 0 & vbNewLine
            ' This removal also clears OutProposedFlag, so the previous record is no longer marked
            ' as proposed to move out.
            sSQL &= "   ,PRV.[OutProposedFlag]   = " & 0 & vbNewLine
            sSQL &= "   ,PRV.[LastMovementDate]   = getdate() " & vbNewLine
            ' The WHEN branches are tried in order: Pickup, Return_, TransferOut, TransferIn,
            ' Depot. Any other type falls through to the LineStatusID test. For example, a
            ' delivery line whose status equals ActiveStatusID gets ReadyStatusID, and a delivery
            ' line in any other status keeps PRV.StatusID.
            sSQL &= "   ,PRV.[StatusID] = CASE WHEN MTRK.ManifestType = " & e_ManifestType.Pickup & " THEN " & vbNewLine
            sSQL &= "       " & typTrackingParams.PickupStatusID & vbNewLine
            sSQL &= "    WHEN MTRK.ManifestType = " & e_ManifestType.Return_ & " THEN " & vbNewLine
            ' No newline is added after these literals, but each following fragment starts with
            ' spaces, so the WHEN keywords stay separate tokens.
            sSQL &= "       " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 16, ReturnTypes.Value, False)
            sSQL &= "    WHEN MTRK.ManifestType = " & e_ManifestType.TransferOut & " THEN " & vbNewLine
            sSQL &= "       " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 19, ReturnTypes.Value, False)
            sSQL &= "    WHEN MTRK.ManifestType = " & e_ManifestType.TransferIn & " THEN " & vbNewLine
            sSQL &= "       " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 21, ReturnTypes.Value, False)
            sSQL &= "    WHEN MTRK.ManifestType = " & e_ManifestType.Depot & " THEN " & vbNewLine
            sSQL &= "       " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 20, ReturnTypes.Value, False)
            sSQL &= "    WHEN MTRK.LineStatusID = " & typTrackingParams.ActiveStatusID & " THEN " & vbNewLine
            sSQL &= "       " & typTrackingParams.ReadyStatusID
            sSQL &= "    ELSE " & vbNewLine
            sSQL &= "       PRV.StatusID "
            sSQL &= "    END " & vbNewLine
            ' The removed-from-active mark is set to 1 only for lines that were active. Otherwise
            ' the existing value is kept, so an earlier mark is never cleared here.
            sSQL &= "   ,PRV.[RemovedFromActiveManifestFlag] = CASE WHEN MTRK.LineStatusID = " & typTrackingParams.ActiveStatusID & " THEN " & vbNewLine
            sSQL &= "       " & 1
            sSQL &= "    ELSE " & vbNewLine
            sSQL &= "       PRV.[RemovedFromActiveManifestFlag] "
            sSQL &= "    END " & vbNewLine
            sSQL &= " FROM [TMS_ConsignmentPlanning] AS [PRV] "
            sSQL &= " INNER JOIN [TMS_ManifestLine] AS [MTRK] ON PRV.ID = MTRK.PrevPlanningID "
            sSQL &= " WHERE MTRK.ID IN(" & sThisIDList & ")" & vbNewLine

            sSQL &= " DELETE [MTRK] "
            sSQL &= " FROM [TMS_ManifestLine] AS [MTRK] "
            ' The manifest lines are deleted last, for the same join reason as the other removals.
            sSQL &= " WHERE MTRK.ID IN(" & sThisIDList & ")" & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' This builds one UPDATE of a manifest's FinancialStatusID. The trailing semicolon and newline
    ''' let results be concatenated into a larger batch.
    ''' </summary>
    Public Shared Function GetSQL_SetTMS_ManifestFinStatus(lManifestID As Long, lFinStatusID As Long, typConnection As clsConnectionVars) As String
        Dim SQL As String
        Try
            SQL = " UPDATE TMS_Manifest SET [FinancialStatusID] = " & lFinStatusID & " WHERE [ID] = " & lManifestID & "; " & vbNewLine

        Catch ex As Exception
            SQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return SQL
    End Function

    ''' <summary>
    ''' This builds one UPDATE of a manifest's StatusID. It ends like the financial version so that
    ''' GetSQL_SetSubManifestStatus can chain many of these.
    ''' </summary>
    Public Shared Function GetSQL_SetTMS_ManifestStatus(lManifestID As Long, lStatusID As Long, typConnection As clsConnectionVars) As String
        Dim SQL As String
        Try
            SQL = " UPDATE TMS_Manifest SET [StatusID] = " & lStatusID & " WHERE [ID] = " & lManifestID & "; " & vbNewLine

        Catch ex As Exception
            SQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return SQL
    End Function

    Public Shared Function GetSQL_SetSubManifestStatus(lstSubManifest As List(Of cls_TMS_Manifest), lStatusID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim sThisSQL As String
            sThisSQL = ""
            ' Each sub-manifest gets its own UPDATE. If one call fails, its entry becomes a
            ' LogCriticalError call inside the batch.
            For Each typSubManifest As cls_TMS_Manifest In lstSubManifest
                sThisSQL &= GetSQL_SetTMS_ManifestStatus(typSubManifest.ID, lStatusID, typConnection) & vbNewLine
            Next
            ' sSQL is assigned only after the loop finishes, so an exception in the loop makes
            ' this method return an empty string. An empty list gives an empty string too.
            sSQL = sThisSQL

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>Sets a list of manifest lines to active to be put on a manifest</summary>
    ''' <param name="lstManifestLineID">List of manifestline IDs to set to active</param>
    Public Shared Function GetSQL_SetManifestLineToActive(lstManifestLineID As List(Of Long),
                                                          typTrackingParams As clsTrackingParams, typConnection As clsConnectionVars,
                                                          Optional lOverrideFromDepotID As Long = 0,
                                                          Optional lstPlanningID As List(Of Long) = Nothing,
                                                          Optional lManifestID As Long = -1) As String

        Dim sSQL As String
        Try
            Dim sWhere As String = ""

            ' The clause starts with WHERE and filters on alias MTRK. Every statement in
            ' GetSQL_MainManifestLinesToActive therefore aliases TMS_ManifestLine as MTRK.
            sWhere = " WHERE "
            ' When planning IDs are supplied, lines are chosen by PrevPlanningID and
            ' lstManifestLineID is ignored. lManifestID narrows the match only when it is
            ' positive, so the default -1 matches lines on any manifest.
            If lstPlanningID IsNot Nothing Then
                sWhere &= " MTRK.PrevPlanningID IN (" & String.Join(",", lstPlanningID) & ") "
                If lManifestID > 0 Then
                    sWhere &= " AND MTRK.ManifestID = " & lManifestID & vbNewLine
                End If
            Else
                ' Without planning IDs, lines are chosen by their own IDs, so lstManifestLineID
                ' must then be non-empty.
                sWhere &= " MTRK.ID IN (" & String.Join(",", lstManifestLineID) & ") " & vbNewLine
            End If

            'Only those which aren't already active/completed etc.
            sWhere &= " AND MTRK.LineStatusID IN( " & typTrackingParams.NotifiedStatusID & ", " & _
                                                      typTrackingParams.ReadyStatusID & ", " & _
                                                      typTrackingParams.PickupStatusID & ", " & _
                                                      typTrackingParams.ScheduledStatusID & ", " & _
                                                      typTrackingParams.PickupInProgressStatusID & ")" & vbNewLine

            ' The caller-supplied depot override passes straight through. Zero means the
            ' manifest's own ToDepotID is used.
            sSQL = GetSQL_MainManifestLinesToActive(sWhere, typTrackingParams, typConnection, lOverrideFromDepotID)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>Used to set ccts to be added to a manifest at the initial stage to active status</summary>
    ''' <param name="sWhere"> Clause to specify which type of manifest lines to change </param>
    ''' <param name="typTrackingParams"> tracking eligible parameters</param>
    ''' <param name="typConnection"> connection to the database</param>
    ''' <param name="lOverrideFromDepotID">depot ID to use instead of the manifest's destination depot</param>
    Private Shared Function GetSQL_MainManifestLinesToActive(sWhere As String, typTrackingParams As clsTrackingParams, typConnection As clsConnectionVars, Optional lOverrideFromDepotID As Long = 0) As String

        ' The statements must run as one batch in this order: close the previous planning records,
        ' insert new ones and capture their IDs in @NewID, update the consignments, then link the
        ' manifest lines to the new records. The table variable exists only within the batch that
        ' declares it.
        Dim sSQL As String = ""
        Try

            'Update the previous line to a completed status
            sSQL &= " UPDATE "
            ' The previous planning record is marked as actually moved out and no longer proposed,
            ' and it is set to the completed status.
            sSQL &= "   [PRV] "
            sSQL &= " SET " & vbNewLine
            sSQL &= "    PRV.[OutActualFlag]   = " & 1 & vbNewLine
            sSQL &= "   ,PRV.[OutProposedFlag]   = " & 0 & vbNewLine
            sSQL &= "   ,PRV.[LastMovementDate]   = getdate() " & vbNewLine
            sSQL &= "   ,PRV.[StatusID] = " & typTrackingParams.CompletedStatusID
            sSQL &= " FROM [TMS_ConsignmentPlanning] AS [PRV] " & vbNewLine
            sSQL &= " INNER JOIN [TMS_ManifestLine] AS [MTRK] ON PRV.ID = MTRK.PrevPlanningID " & vbNewLine
            sSQL &= sWhere & vbNewLine & vbNewLine

            ' OUTPUT collects the ID of every inserted planning row. The final UPDATE joins on
            ' these IDs to find which manifest lines to link.
            sSQL &= " DECLARE @NewID AS TABLE(ID Bigint) "
            sSQL &= " INSERT INTO [TMS_ConsignmentPlanning] " & vbNewLine
            sSQL &= " ( " & vbNewLine
            sSQL &= "  [ConsignmentID] " & vbNewLine
            sSQL &= ", [LocationReferenceTypeID] " & vbNewLine
            sSQL &= ", [LocationReferenceID] " & vbNewLine
            sSQL &= ", [StatusID] " & vbNewLine
            sSQL &= ", [LastMovementDate] " & vbNewLine
            sSQL &= ", [CNItemLineID] "
            sSQL &= ", [InActualFlag] " & vbNewLine
            sSQL &= ", [OutActualFlag] " & vbNewLine
            sSQL &= ", [InProposedFlag] " & vbNewLine
            sSQL &= ", [OutProposedFlag] " & vbNewLine
            sSQL &= " ) " & vbNewLine
            sSQL &= " OUTPUT INSERTED.ID INTO @NewID "
            sSQL &= " SELECT " & vbNewLine
            sSQL &= "  MTRK.[ConsignmentID] " & vbNewLine
            ' The location type is chosen as follows. A direct-delivery pickup gets the
            ' destination type, and any other pickup gets the depot type. Among other manifest
            ' types, GoodsIn gets the destination type and the rest get the depot type. ISNULL
            ' lets the container's flag win over the consignment's: a container flag of NULL with
            ' a consignment flag of 1 counts as direct delivery.
            sSQL &= ", CASE WHEN  MTRK.ManifestType = " & e_ManifestType.Pickup & " AND ISNULL(TMS_ConsignmentContainer.DirectDeliveryFlag, TMS_Consignment.DirectDeliveryFlag) = 1 THEN "
            sSQL &= "      " & typTrackingParams.DestinationLocationID & vbNewLine
            sSQL &= " WHEN MTRK.ManifestType = " & e_ManifestType.Pickup & " THEN"
            sSQL &= "    " & typTrackingParams.DepotLocationID & vbNewLine
            sSQL &= "  ELSE "
            sSQL &= "    CASE WHEN MTRK.ManifestType = " & e_ManifestType.GoodsIn & " THEN " & vbNewLine
            sSQL &= "      " & typTrackingParams.DestinationLocationID & vbNewLine
            sSQL &= "    ELSE " & vbNewLine
            sSQL &= "      " & typTrackingParams.DepotLocationID & vbNewLine
            sSQL &= "    END " & vbNewLine
            sSQL &= "  END AS LocationReferenceTypeID " & vbNewLine
            ' A non-zero override puts the same depot on every inserted row in place of each
            ' manifest's ToDepotID.
            If lOverrideFromDepotID <> 0 Then
                sSQL &= ", " & lOverrideFromDepotID & " AS LocationReferenceID " & vbNewLine
            Else
                'Using previous depot (which is recorded on the linking manifest), add depot as at the next manifests start
                sSQL &= ", MNFS.ToDepotID AS LocationReferenceID " & vbNewLine
            End If
            ' The new record starts as proposed, with InProposedFlag 1 and the other three flags
            ' 0.
            sSQL &= ", " & typTrackingParams.ProposedStatusID & " AS StatusID " & vbNewLine
            sSQL &= ", getdate() AS LastMovementDate" & vbNewLine
            sSQL &= ", MTRK.CNItemLineID " & vbNewLine
            sSQL &= ", 0 AS InActualFlag" & vbNewLine
            sSQL &= ", 0 AS OutActualFlag" & vbNewLine
            sSQL &= ", 1 AS [InProposedFlag] " & vbNewLine
            sSQL &= ", 0 AS OutProposedFlag " & vbNewLine
            ' The manifest join supplies ToDepotID, and the consignment and container joins supply
            ' the direct-delivery flags. The container join is a LEFT join so lines without a
            ' container still produce a row.
            sSQL &= " FROM [TMS_ManifestLine] AS [MTRK] " & vbNewLine
            sSQL &= " INNER JOIN [TMS_Manifest] AS [MNFS] ON MTRK.ManifestID = MNFS.ID " & vbNewLine
            sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = MTRK.ConsignmentID "
            sSQL &= " LEFT JOIN TMS_ConsignmentContainer ON TMS_ConsignmentContainer.CNItemLineID = MTRK.CNItemLineID "
            sSQL &= sWhere & vbNewLine

            'Update the consignment where required
            sSQL &= " UPDATE TMS_Consignment " & vbNewLine
            ' The CONSIGN_OPER_STATUS value is looked up once while the SQL is being built. The
            ' trailing condition limits this update to direct-delivery lines.
            sSQL &= "   SET PhysicalStatusID = " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", 2, ReturnTypes.Value, False) & vbNewLine
            sSQL &= " FROM TMS_ManifestLine AS MTRK " & vbNewLine
            sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = MTRK.ConsignmentID " & vbNewLine
            sSQL &= " LEFT JOIN TMS_ConsignmentContainer ON TMS_ConsignmentContainer.CNItemLineID = MTRK.CNItemLineID "
            sSQL &= sWhere
            sSQL &= " AND ISNULL(TMS_ConsignmentContainer.DirectDeliveryFlag, TMS_Consignment.DirectDeliveryFlag) = 1 " & vbNewLine & vbNewLine

            ' The defaults are loaded on first use and kept in the shared field. Later calls reuse
            ' them whatever connection they are given.
            If _typConsignmentDefaults Is Nothing Then _typConsignmentDefaults = New clsDefaultValueVar(typConnection, "CONSIGNMENT")

            sSQL &= " UPDATE TMS_Consignment " & vbNewLine
            ' An existing ActualPickupDate is kept, and only a NULL value is filled with the
            ' current time.
            sSQL &= "   SET ActualPickupDate = ISNULL(ActualPickupDate, GetDate()) " & vbNewLine
            ' PickupDate is overwritten only when the consignment default is Yes.
            If _typConsignmentDefaults.GetValue_DefaultValue("USE_ACTUAL_PICKUP_DELIVERY_DATES") = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)) Then
                sSQL &= "  , PickupDate = ISNULL(ActualPickupDate, GetDate()) " & vbNewLine
            End If
            sSQL &= " FROM TMS_ManifestLine AS MTRK " & vbNewLine
            sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = MTRK.ConsignmentID " & vbNewLine
            sSQL &= sWhere
            ' Pickup dates are stamped only for lines on pickup manifests.
            sSQL &= " AND MTRK.ManifestType = " & e_ManifestType.Pickup & vbNewLine & vbNewLine

            'Add the record for the new listing
            sSQL &= " UPDATE "
            sSQL &= "   [MTRK] "
            sSQL &= " SET " & vbNewLine
            ' Each selected line is pointed at the planning row inserted for it. A later removal
            ' follows this NextPlanningID to delete that row again.
            sSQL &= "   [NextPlanningID] = ConsPlanning.ID " & vbNewLine
            'Update the tracking line so that it's clear that it's moved on and at what point
            sSQL &= "  ,[LineStatusID]   = CASE WHEN MTRK.ManifestType = " & e_ManifestType.Pickup & " THEN " & typTrackingParams.PickedUpStatusID
            sSQL &= "  ELSE " & typTrackingParams.ActiveStatusID & " END " & vbNewLine
            sSQL &= "  ,[LastMovementDate]   = getdate() " & vbNewLine
            ' A direct-delivery line becomes a GoodsIn line, whatever manifest type it had before.
            sSQL &= "  ,[ManifestType] = CASE WHEN ISNULL(TMS_ConsignmentContainer.DirectDeliveryFlag, TMS_Consignment.DirectDeliveryFlag) = 1 THEN " & e_ManifestType.GoodsIn & " ELSE MTRK.ManifestType END" & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= "     @NewID AS NewID " & vbNewLine
            sSQL &= " INNER JOIN TMS_ConsignmentPlanning AS ConsPlanning ON ConsPlanning.ID = NewID.ID " & vbNewLine
            ' New planning rows are matched to lines by consignment and item line. sWhere then
            ' restricts the match to the lines being activated.
            sSQL &= " INNER JOIN [TMS_ManifestLine] AS [MTRK] ON ConsPlanning.ConsignmentID = MTRK.ConsignmentID "
            sSQL &= " AND ConsPlanning.CNItemLineID = MTRK.CNItemLineID  " & vbNewLine
            sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = MTRK.ConsignmentID " & vbNewLine
            sSQL &= " LEFT JOIN TMS_ConsignmentContainer ON TMS_ConsignmentContainer.CNItemLineID = MTRK.CNItemLineID "
            sSQL &= sWhere & vbNewLine & vbNewLine


        Catch ex As Exception
            ' On failure, the caller receives a LogCriticalError call in place of the activation
            ' batch.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

End Class
