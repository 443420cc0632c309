' Builds T-SQL batches that move manifest lines and their consignment planning rows from one
' tracking state to the next, and in some cases runs them. Status, location and offsite IDs come
' from clsParamVar.GetID lookups keyed by a parameter group and a number, while manifest types are
' written into the SQL as literal numbers. The container-line methods build a WHERE clause over
' manifest lines aliased MTRK and pass it to GetSQL_MainManifestContainerLinesToActive, which
' closes each line's previous planning row, inserts a new one and links the line to it.
' GetSQL_SetManifestLineTo instead advances the next planning row of finished lines and the lines
' that start from that row. On error each GetSQL_ method reports through the connection's handler
' and puts an EXEC LogCriticalError call naming the method into the returned text.
Imports DBStructure.TableSpecific
Imports CommonLibrary

Partial Public Class clsTMS_Manifest
	Implements AdvancedTextBox.iGetDetails

#Region "Specific table Update/Add/Get definition File for TMS_Manifest"

#Region "Calling Functions"

#Region "Barcode Check/Remove Manifest Line Trannsaction"

	'TRANS DETAILS
	'OPERATION: Pickup / Transfer (IN MANIFEST)
	'TRANSACTION: Remove Manifest line from Container
	'Only for Customer Return Container
	Public Shared Function SetAllReadyEquivContainerLinesToInTransit(ByVal lManifestID As Long, _
																 ByVal typConnection As clsConnectionVars) As String
		' Only returns SQL text and executes nothing, so the caller must run it. The filter keeps
		' lines of this manifest whose status is tracking status parameter 19 or 20.
		Dim sSQL As String = ""

		Try

			'Container in manifest should be set Pickup linetype to InTransit if conainer already pickup 
			' Because when want to pickup it, container need to remove from the pickup manifest before save it and now to scan pickup is same condition as.
			'That's make this manifest pickup can't do pickup directly and become a dummy manifest
			sSQL = GetSQL_MainManifestContainerLinesToActive(" WHERE MTRK.ManifestID = " & lManifestID & " AND MTRK.LineStatusID IN( " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 19) & ", " &
															 clsParamVar.GetID(typConnection, "TRACKING_STATUS", 20) & ")" & vbCrLf, typConnection)

		Catch ex As Exception
			' The returned text is still executable, so a caller that runs it logs the failure
			' instead of running a partial update.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Builds the container-line SQL and runs it as one batch through ExecSQL. It returns that
	''' call's result, or False when building or running throws.
	''' </summary>
	Public Shared Function SetManifestContainerLineToActive(ByVal lstManifestLineID As List(Of Long), typConnection As clsConnectionVars, Optional ByVal lstPlanningID As List(Of Long) = Nothing, Optional ByVal lManifestID As Long = -1) As Boolean
		Dim bSuccess As Boolean
		Try
			' The batch must run as a whole, because its later statements read the @NewID table
			' variable declared inside it.
			Dim sSQL As String = GetSQL_SetManifestContainerLineToActive(lstManifestLineID, typConnection, lstPlanningID, lManifestID)
			bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			bSuccess = False
		End Try

		Return bSuccess

	End Function

	''' <summary>
	''' Two selection modes. When lstPlanningID is given, lines are picked by their previous
	''' planning row and lstManifestLineID is ignored. Otherwise they are picked by their own IDs.
	''' With lstPlanningID {12,15} and lManifestID 40 the clause becomes " WHERE
	''' MTRK.PrevPlanningID IN (12,15)  AND MTRK.ManifestID = 40".
	''' </summary>
	Public Shared Function GetSQL_SetManifestContainerLineToActive(ByVal lstManifestLineID As List(Of Long), typConnection As clsConnectionVars, Optional ByVal lstPlanningID As List(Of Long) = Nothing, Optional ByVal lManifestID As Long = -1) As String

		Dim sSQL As String = ""

		Try
			Dim sWhere As String = ""
			sWhere = " WHERE "
			' Whichever list is used must hold at least one ID, since String.Join of an empty list
			' leaves nothing between the brackets of IN ().
			If lstPlanningID IsNot Nothing Then
				sWhere &= " MTRK.PrevPlanningID IN (" & String.Join(",", lstPlanningID) & ") "
				' The default of -1, or any value of 0 or less, leaves the manifest unrestricted,
				' so matching lines on every manifest are included.
				If lManifestID > 0 Then
					sWhere &= " AND MTRK.ManifestID = " & lManifestID & vbCrLf
				End If
			Else
				sWhere &= " MTRK.ID IN (" & String.Join(",", lstManifestLineID) & ") " & vbCrLf
			End If
			' Only lines in one of the six listed tracking statuses take part. Every statement of
			' the generated batch repeats this filter, which is why the line-status update runs
			' last.
			sWhere &= " AND MTRK.LineStatusID IN( " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 16) & ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 17) & ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 19) & ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 21) & ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 22) & ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 20) & ")" & vbCrLf
			' The MTRK alias in this clause must match the alias used for TMS_ManifestLine in each
			' statement of the main builder.
			sSQL = GetSQL_MainManifestContainerLinesToActive(sWhere, typConnection)

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	'set all other Container Planning where this line by using Planning Items.
	'Condiser if this line is come from previous planning item, need to update InTripFlag, LastMovementDate and StatusID
	'Status only update when changing from "Ready" - if from InPlanning status then already InPlanning else if it was ToPickup then also will be InPlanning.
	'Replan this manifest line to new planning item
	'Replan update the replan new line
	Private Shared Function GetSQL_MainManifestContainerLinesToActive(ByVal sWhere As String, typConnection As clsConnectionVars) As String
		' The batch has three statements that share sWhere. The first closes the previous planning
		' row, the second inserts a new planning row per line, and the third points each line at
		' its new row. The third changes LineStatusID, so if it ran earlier, the status filter
		' would drop those lines from the other two.
		Dim sSQL As String = ""

		Try

			Dim sb As New Text.StringBuilder
			' Statement 1 marks the planning row the line came from as actually out and no longer
			' proposed out, stamps it and sets it to tracking status parameter 7. A line with no
			' matching PrevPlanningID is skipped by the inner join.
			sb.AppendLine(" UPDATE ")
			sb.AppendLine("   [PRV] ")
			sb.AppendLine(" SET ")
			sb.AppendLine("    PRV.[OutActualFlag]   = " & 1)
			sb.AppendLine("   ,PRV.[OutProposedFlag]   = " & 0)
			sb.AppendLine("   ,PRV.[LastMovementDate]   = getdate() ")
			sb.AppendLine("   ,PRV.[StatusID] = " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 7))
			sb.AppendLine(" FROM [TMS_ConsignmentPlanning] AS [PRV] ")
			sb.AppendLine(" INNER JOIN [TMS_ManifestLine] AS [MTRK] ON PRV.ID = MTRK.PrevPlanningID ")
			sb.AppendLine(sWhere)
			' @NewID collects the IDs produced by the insert through OUTPUT INSERTED.ID, so the
			' third statement can find exactly the rows this batch created.
			sb.AppendLine(" DECLARE @NewID AS TABLE(ID Bigint) ")
			sb.AppendLine(" INSERT INTO [TMS_ConsignmentPlanning] ")
			sb.AppendLine(" ( ")
			sb.Append("  [ConsignmentID] ")
			sb.Append(", [LocationReferenceTypeID] ")
			sb.Append(", [LocationReferenceID] ")
			sb.Append(", [StatusID] ")
			sb.Append(", [LastMovementDate] ")
			sb.Append(", [CNItemLineID] ")
			sb.Append(", [InActualFlag] ")
			sb.Append(", [OutActualFlag] ")
			sb.Append(", [InProposedFlag] ")
			sb.Append(", [OutProposedFlag] ")
			sb.AppendLine(" ) ")
			sb.AppendLine(" OUTPUT INSERTED.ID INTO @NewID ")
			' The new row is proposed in at the manifest's destination depot (ToDepotID), with
			' tracking status parameter 2. The inner join to TMS_ConsignmentContainer means a line
			' with no container row gets no new planning row.
			sb.AppendLine(" SELECT ")
			sb.AppendLine("  MTRK.[ConsignmentID] ")
			' The WHENs are tested in order, so the direct-flag cases must stay ahead of the
			' general type 5 or 7 case. There is no ELSE, so a manifest type other than 5 to 8
			' inserts a NULL location type.
			sb.AppendLine(", CASE WHEN MTRK.ManifestType = " & 5 & " AND TMS_ConsignmentContainer.PickupDirectFlag = 1 THEN ")
			sb.AppendLine("      " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 1))
			sb.AppendLine(" WHEN MTRK.ManifestType = " & 6 & " THEN ")
			sb.AppendLine("      " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 1))
			' Example: type 7 with DropOffDirectFlag 1 and ReturnOffsiteTypeID equal to
			' OFFSITE_TYPE 2 takes TRACKING_LOCATION 8. The same case with a different offsite
			' type takes TRACKING_LOCATION 3. If ReturnOffsiteTypeID is NULL, neither comparison
			' is true, and the row falls through to the plain type 7 branch, which also gives 3.
			sb.Append(" WHEN MTRK.ManifestType = " & 7 & " AND TMS_ConsignmentContainer.DropOffDirectFlag = 1 AND TMS_ConsignmentContainer.ReturnOffsiteTypeID = ")
			sb.Append(clsParamVar.GetID(typConnection, "OFFSITE_TYPE", 2))
			sb.AppendLine(" THEN ")
			sb.AppendLine("      " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 8))
			sb.Append(" WHEN MTRK.ManifestType = " & 7 & " AND TMS_ConsignmentContainer.DropOffDirectFlag = 1 AND TMS_ConsignmentContainer.ReturnOffsiteTypeID <> ")
			sb.Append(clsParamVar.GetID(typConnection, "OFFSITE_TYPE", 2))
			sb.AppendLine(" THEN ")
			sb.AppendLine("      " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 3))
			sb.AppendLine(" WHEN MTRK.ManifestType = " & 5 & " OR MTRK.ManifestType = " & 7 & " THEN ")
			sb.AppendLine("    " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 3))
			sb.AppendLine(" WHEN MTRK.ManifestType = " & 8 & " THEN ")
			sb.AppendLine("    " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 8))
			sb.AppendLine("  END AS LocationReferenceTypeID ")
			sb.AppendLine(", MNFS.ToDepotID AS LocationReferenceID ")
			sb.AppendLine(", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 2) & " AS StatusID ")
			sb.AppendLine(", getdate() AS LastMovementDate")
			sb.AppendLine(", MTRK.CNItemLineID ")
			sb.AppendLine(", 0 AS InActualFlag")
			sb.AppendLine(", 0 AS OutActualFlag")
			sb.AppendLine(", 1 AS [InProposedFlag] ")
			sb.AppendLine(", 0 AS OutProposedFlag ")
			sb.AppendLine(" FROM [TMS_ManifestLine] AS [MTRK] ")
			sb.AppendLine(" INNER JOIN [TMS_Manifest] AS [MNFS] ON MTRK.ManifestID = MNFS.ID ")
			sb.AppendLine(" INNER JOIN TMS_Consignment ON TMS_Consignment.ID = MTRK.ConsignmentID ")
			sb.AppendLine(" INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = MTRK.CNItemLineID ")
			sb.AppendLine(" INNER JOIN TMS_ConsignmentContainer ON TMS_ConsignmentContainer.CNItemLineID = MTRK.CNItemLineID ")
			sb.AppendLine(sWhere)

			' Statement 3 joins the new planning rows back to lines by ConsignmentID and
			' CNItemLineID, and repeats sWhere so that only the selected lines are updated.
			sb.AppendLine(" UPDATE [MTRK] SET ")
			sb.AppendLine("   [NextPlanningID] = ConsPlanning.ID ")
			' In an UPDATE, every SET expression reads the row's values from before the update.
			' This CASE therefore sees the old ManifestType even though ManifestType is changed in
			' the same statement. A type 7 line always gets status 23 here, even when the line
			' becomes type 8.
			sb.AppendLine("  ,[LineStatusID]   = CASE WHEN MTRK.ManifestType = " & 5 & " THEN ")
			sb.Append(clsParamVar.GetID(typConnection, "TRACKING_STATUS", 18))
			sb.AppendLine("  WHEN MTRK.ManifestType = " & 7 & " THEN " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 23))
			sb.AppendLine("  WHEN MTRK.ManifestType = " & 6 & " THEN " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 24))
			sb.AppendLine("  WHEN MTRK.ManifestType = " & 8 & " THEN " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 24))
			sb.AppendLine(" END ")
			sb.AppendLine("  ,[LastMovementDate]   = getdate() ")
			' Direct lines are converted here: type 5 becomes 6 when PickupDirectFlag is 1, and
			' type 7 becomes 8 when DropOffDirectFlag is 1. ISNULL and the LEFT JOIN below let a
			' line without a container row keep its type.
			sb.AppendLine("  ,[ManifestType] = CASE WHEN MTRK.ManifestType = " & 5 & " AND ISNULL(TMS_ConsignmentContainer.PickupDirectFlag, 0) = 1 THEN " & 6)
			sb.AppendLine("  WHEN MTRK.ManifestType = " & 7 & " AND TMS_ConsignmentContainer.DropOffDirectFlag = 1 THEN " & 8)
			sb.AppendLine(" ELSE MTRK.ManifestType END")

			sb.AppendLine(" FROM ")
			sb.AppendLine("     @NewID AS NewLineID ")
			sb.AppendLine(" INNER JOIN TMS_ConsignmentPlanning AS ConsPlanning ON ConsPlanning.ID = NewLineID.ID ")
			sb.AppendLine(" INNER JOIN [TMS_ManifestLine] AS [MTRK] ON ConsPlanning.ConsignmentID = MTRK.ConsignmentID ")
			sb.AppendLine(" AND ConsPlanning.CNItemLineID = MTRK.CNItemLineID  ")
			sb.AppendLine(" INNER JOIN TMS_Consignment ON TMS_Consignment.ID = MTRK.ConsignmentID ")
			sb.AppendLine(" LEFT JOIN TMS_ConsignmentContainer ON TMS_ConsignmentContainer.CNItemLineID = MTRK.CNItemLineID ")
			sb.AppendLine(sWhere)

			sSQL = sb.ToString()

		Catch ex As Exception
			' On failure the method returns a one-line log call instead of the half-built batch.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	'TRANS DETAILS
	'OPERATION: Transfer (OUT MANIFEST)
	'TRANSACTION: Remove Manifest line from Container
	Public Shared Function SetAllReadyAndNotifiedLinesToInTransit(ByVal lManifestID As Long, _
																 ByVal typTrackingParams As clsTrackingParams, _
																 ByVal typConnection As clsConnectionVars) As String
		' The status list comes from the caller's tracking parameters rather than clsParamVar, and
		' holds the notified and ready status IDs.
		Dim sSQL As String = ""

		Try
			Dim sWhere As String = ""
			'Also eventho Notified status can set container to inTransit then sould also able to select this condintion. Screen Load for container show container already active
			'If user want to remove line they actually remove these line form container and now status not notify again that's why the remove line can run.
			sWhere = " WHERE MTRK.ManifestID = " & lManifestID
			sWhere &= " AND MTRK.LineStatusID IN( " & typTrackingParams.NotifiedStatusID & ", " & typTrackingParams.ReadyStatusID & ")" & vbCrLf
			' The clause and a final argument of 0 are passed to GetSQL_MainManifestLinesToActive,
			' which builds the statements from them.
			sSQL = GetSQL_MainManifestLinesToActive(sWhere, typTrackingParams, typConnection, 0)

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

#End Region

#Region "SetManifestLineTo..."
	''' <summary>
	''' Single-line form: wraps the line ID and its one expected status in lists and delegates to
	''' the list overload, with the same depot override.
	''' </summary>
	Public Shared Function GetSQL_SetManifestLineTo(ByVal lManifestLineID As Long, _
												ByVal eStatusType As e_TrackingStatus, _
												ByVal lExpectedStatusID As Long, _
												ByVal lFreightTypeID As Long, _
												ByVal typConnection As clsConnectionVars, Optional ByVal lOverrideDepotID As Long = 0) As String
		Dim sSQL As String = ""
		Try

			Dim lstPrevStatus As New List(Of Long)({lExpectedStatusID})
			sSQL = GetSQL_SetManifestLineTo(New List(Of Long) From {lManifestLineID}, eStatusType, lstPrevStatus, lFreightTypeID, typConnection, lOverrideDepotID)

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Builds three statements over lines whose ID is listed and whose status is one of the
	''' expected ones. First, lines starting from each line's next planning row get tracking status
	''' parameter 3. Next, that planning row is marked actually in. Last, the lines themselves get
	''' the status for eStatusType. The last step changes LineStatusID, so it must stay last, or the
	''' status filter would match nothing for the first two.
	''' </summary>
	Public Shared Function GetSQL_SetManifestLineTo(ByVal lstManifestLineID As List(Of Long),
												ByVal eStatusType As e_TrackingStatus,
												ByVal lstExpectedStatusIDs As List(Of Long),
												ByVal lFreightTypeID As Long,
												ByVal typConnection As clsConnectionVars, Optional ByVal lOverrideDepotID As Long = 0) As String
		Dim sSQL As String = ""
		Try
			'Get expected status
			Dim sNewStatusID As String = ""
			Dim sNewNextStatusID As String = ""
			Dim sWhere As String = ""
			Dim sCNStatus As String = ""
			' Flag 6 of the freight type parameter decides two things: the status given to type 3
			' lines, and whether the type 7 container cases and their joins are added.
			Dim classFreightType As ManageParameters.cls_Param = clsParamVar.GetClass(typConnection, "FREIGHT_TYPE", lFreightTypeID, False)

			sNewStatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eStatusType)
			sNewNextStatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", 3)
			sCNStatus = clsParamVar.GetID(typConnection, "TRACKING_STATUS", 6)

			sWhere = " WHERE ManifestLine.ID IN(" & String.Join(",", lstManifestLineID) & ") " & vbCrLf
			sWhere &= " AND ManifestLine.LineStatusID IN (" & String.Join(",", lstExpectedStatusIDs) & ")" & vbCrLf


			sSQL &= " UPDATE "
			sSQL &= "   [ManifestLine_NXT] "
			sSQL &= " SET " & vbCrLf
			sSQL &= "    [LineStatusID] = " & sNewNextStatusID & vbCrLf
			sSQL &= "   ,[LastMovementDate]  = getdate() " & vbCrLf
			sSQL &= " FROM "
			sSQL &= "    [TMS_ManifestLine] AS [ManifestLine] " & vbCrLf
			' Lines of a later manifest are found by their PrevPlanningID equalling this line's
			' NextPlanningID. A line without a NextPlanningID updates nothing here.
			sSQL &= " INNER JOIN TMS_ManifestLine AS ManifestLine_NXT ON ManifestLine_NXT.PrevPlanningID = ManifestLine.NextPlanningID "
			sSQL &= sWhere & ";" & vbCrLf & vbCrLf

			sSQL &= " UPDATE "
			sSQL &= "   [NXT] "
			sSQL &= " SET " & vbCrLf
			sSQL &= "    NXT.[InActualFlag]   = " & 1 & vbCrLf
			sSQL &= "   ,NXT.[InProposedFlag]   = " & 0 & vbCrLf
			' Types 3, 5, 6 and 8 map to statuses 6 (or 21 under the freight flag), 19, 1 and 7
			' respectively. Any other type, including type 7 when the flag is off, falls to the
			' ELSE and gets status 3.
			sSQL &= "   ,[StatusID] = CASE WHEN ManifestLine.ManifestType = " & 3 & " THEN " & vbCrLf

			If classFreightType.FlagField(6) = 1 Then
				'As the moment once container is return back from transfer only set ready for washing when scan to wash
				sSQL &= clsParamVar.GetID(typConnection, "TRACKING_STATUS", 21)
			Else
				sSQL &= sCNStatus & vbCrLf
			End If
			sSQL &= " WHEN ManifestLine.ManifestType = " & 5 & " THEN " & vbCrLf
			sSQL &= clsParamVar.GetID(typConnection, "TRACKING_STATUS", 19) & vbCrLf
			sSQL &= " WHEN ManifestLine.ManifestType = " & 6 & " THEN " & vbCrLf
			sSQL &= clsParamVar.GetID(typConnection, "TRACKING_STATUS", 1) & vbCrLf

			sSQL &= " WHEN ManifestLine.ManifestType = " & 8 & " THEN " & vbCrLf
			sSQL &= clsParamVar.GetID(typConnection, "TRACKING_STATUS", 7) & vbCrLf
			If classFreightType.FlagField(6) = 1 Then
				' With the flag set, a type 7 line whose ReturnOffsiteTypeID is OFFSITE_TYPE 1
				' gets status 7. One with OFFSITE_TYPE 2 and DropOffDirectFlag 1 gets status 3,
				' the same value as the ELSE. These WHENs read TMS_ConsignmentContainer, so they
				' are added only under the same flag as the joins further down.
				sSQL &= " WHEN ManifestLine.ManifestType = " & 7 & " AND TMS_ConsignmentContainer.ReturnOffsiteTypeID = " & clsParamVar.GetID(typConnection, "OFFSITE_TYPE", 1) & " THEN " & vbCrLf
				sSQL &= clsParamVar.GetID(typConnection, "TRACKING_STATUS", 7) & vbCrLf
				sSQL &= " WHEN ManifestLine.ManifestType = " & 7 & " AND TMS_ConsignmentContainer.ReturnOffsiteTypeID = " & clsParamVar.GetID(typConnection, "OFFSITE_TYPE", 2) & " AND TMS_ConsignmentContainer.DropOffDirectFlag = 1 THEN " & vbCrLf
				sSQL &= clsParamVar.GetID(typConnection, "TRACKING_STATUS", 3) & vbCrLf
			End If

			sSQL &= " ELSE " & sNewNextStatusID & " END " & vbCrLf
			' Only a positive override moves the planning row to another depot; the default of 0
			' keeps its LocationReferenceID.
			If lOverrideDepotID > 0 Then
				sSQL &= " , LocationReferenceID = " & lOverrideDepotID
			End If
			sSQL &= "   ,NXT.[LastMovementDate]  = getdate() " & vbCrLf
			sSQL &= "   FROM "
			sSQL &= "     [TMS_ManifestLine] AS [ManifestLine] " & vbCrLf
			sSQL &= "   INNER JOIN TMS_ConsignmentPlanning AS NXT ON NXT.ID = ManifestLine.NextPlanningID " & vbCrLf
			'This left join need also "COMPONENT_WITH_CONTAINER_TRAKING" because need to see if this last line have confirm fail container in CN.
			If classFreightType.FlagField(6) = 1 Then
				' LEFT JOIN keeps lines without a container row; for those lines, the type 7
				' comparisons are not true and the ELSE applies.
				sSQL &= " LEFT JOIN TMS_ConsignmentContainer ON TMS_ConsignmentContainer.CNItemLineID = ManifestLine.CNItemLineID " & vbCrLf
				sSQL &= " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = ManifestLine.ConsignmentID " & vbCrLf
			End If
			sSQL &= sWhere


			sSQL &= " UPDATE "
			sSQL &= "   [ManifestLine] "
			sSQL &= " SET " & vbCrLf
			' The line's own status changes only here and last, after the other statements have
			' used the expected-status filter.
			sSQL &= "    [LineStatusID]   = " & sNewStatusID & vbCrLf
			sSQL &= "   ,[LastMovementDate]   = getdate() " & vbCrLf
			sSQL &= "   FROM [TMS_ManifestLine] AS [ManifestLine] "
			sSQL &= sWhere & ";" & vbCrLf & vbCrLf

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function
#End Region

#Region "SetManifestLineLines to..."

#Region "SetManifestLinesTrackingStatusTo"

	''' <summary>
	''' Builds the status change for one manifest and runs it. When bUseExternalTxn is True it goes
	''' through ExecTransaction on the connector; otherwise it goes through
	''' clsCommonFunctions.CompleteTransaction. It returns False if building or running throws.
	''' </summary>
	Public Shared Function SetManifestLinesTrackingStatusTo(ByVal lManifestID As Long,
															ByVal eNewTrackingStatus As e_TrackingStatus,
															ByVal eExpectedTrackingStatusID As e_TrackingStatus,
															ByVal eManifestType As e_ManifestType,
														ByVal typConnection As clsConnectionVars, Optional bUseExternalTxn As Boolean = False) As Boolean

		Dim bSuccess As Boolean = False

		Try
			Dim sbSQL As New System.Text.StringBuilder
			sbSQL.AppendLine(GetSQL_SetManifestLinesTrackingStatusTo(lManifestID, eNewTrackingStatus, eExpectedTrackingStatusID, eManifestType, typConnection))

			If sbSQL.ToString <> "" Then
				If bUseExternalTxn Then
					bSuccess = typConnection.dbcConnector.ExecTransaction(sbSQL.ToString)
				Else
					bSuccess = clsCommonFunctions.CompleteTransaction(typConnection, sbSQL.ToString)
				End If
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess

	End Function

	''' <summary>
	''' Single-manifest form that wraps the ID in a list for the list overload. On error it clears
	''' what was built, so only the log call is returned.
	''' </summary>
	Public Shared Function GetSQL_SetManifestLinesTrackingStatusTo(ByVal lManifestID As Long, ByVal eNewTrackingStatus As e_TrackingStatus, ByVal eExpectedTrackingStatusID As e_TrackingStatus, ByVal eManifestType As e_ManifestType, ByVal typConnection As clsConnectionVars) As String

		Dim sbSQL As New System.Text.StringBuilder

		Try
			Dim lstManifestID As New List(Of Long) From {lManifestID}
			sbSQL.AppendLine(GetSQL_SetManifestLinesTrackingStatusTo(lstManifestID, eNewTrackingStatus, eExpectedTrackingStatusID, eManifestType, typConnection))

		Catch ex As Exception
			sbSQL.Clear.AppendLine(" EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'")
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sbSQL.ToString

	End Function

	''' <summary>
	''' Changes lines from one tracking status to another, but only for lines of the given manifest
	''' type on the listed manifests. Lines in any other status or type are left alone. The manifest
	''' type enum is written as its integer value, while both statuses are translated to IDs through
	''' clsParamVar.GetID.
	''' </summary>
	Public Shared Function GetSQL_SetManifestLinesTrackingStatusTo(ByVal lstManifestID As List(Of Long), ByVal eNewTrackingStatus As e_TrackingStatus, ByVal eExpectedTrackingStatusID As e_TrackingStatus, ByVal eManifestType As e_ManifestType, ByVal typConnection As clsConnectionVars) As String

		Dim sbSQL As New System.Text.StringBuilder

		Try

			Dim lNewTrackingStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eNewTrackingStatus)
			Dim lExpectedTrackingStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eExpectedTrackingStatusID)

			' The values are declared once as SQL variables, so the UPDATE below refers to them by
			' name rather than repeating literals.
			sbSQL.AppendLine(" DECLARE @NewTrackingStatusID AS INT = " & lNewTrackingStatusID)
			sbSQL.AppendLine(" DECLARE @ExpectedTrackingStatusID AS INT = " & lExpectedTrackingStatusID)
			sbSQL.AppendLine(" DECLARE @ManifestTypeEnum AS INT = " & CInt(eManifestType))

			sbSQL.AppendLine(" UPDATE TMS_ManifestLine ")
			sbSQL.AppendLine(" SET LineStatusID = @NewTrackingStatusID ")
			sbSQL.AppendLine(" WHERE ")
			sbSQL.AppendLine(" ManifestType = @ManifestTypeEnum ")
			' The list needs at least one manifest ID to produce a usable IN clause.
			sbSQL.AppendLine(" AND ManifestID IN (" & String.Join(",", lstManifestID) & ") ")
			sbSQL.AppendLine(" AND LineStatusID = @ExpectedTrackingStatusID ")
			sbSQL.Append(" ; ")

		Catch ex As Exception
			' Unlike the single-manifest form, this does not clear the builder first, so the log
			' call follows any SQL already appended.
			sbSQL.AppendLine(" EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'")
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sbSQL.ToString

	End Function

#End Region

#End Region

#End Region

#End Region

End Class
