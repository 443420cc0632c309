' Picks consignments that sit on delivery runs and puts their open tracking records onto
' manifests, one manifest per delivery run and delivery date. AutoManifestConsignmentListing drops
' excluded statuses and rows with no run, then hands the IDs to CreateManifestsWithDeliveryRuns.
' That method loads rows through GetSQL_ConsignmentsWithManifestingInfo, filters each row by the
' run's time window, its existing manifest lines, GetConsignmentPlans and physical status, and
' groups survivors into DelRunChunk objects. It then reuses or creates a manifest per chunk and
' attaches lines in drop order. Counts, manifest IDs and message text collect in an
' AutoManifestResults passed by reference; with a task header, text is appended there and no
' confirmation is asked.
Imports DBConnector
Imports LANTAVIA_Enums
Imports CentralHandlerLibrary
Imports DBStructure.clsTMS_Manifest

Public Class clsAutoManifest

#Region "Enums and classes for code readability"
	''' <summary>
	''' Holds the consignments that share one delivery run and one delivery date. Each job type gets
	''' its own list, split by whether a manifest template was found for the run.
	''' </summary>
	Private Class DelRunChunk
		''' <summary>
		''' One consignment row from the query. GetConsignmentPlans and the status check later add
		''' the tracking IDs, the location type and the manifest type.
		''' </summary>
		Public Class ConsignDetail
			Public ID As Long
			Public DropSequence As Integer
			Public ConsignmentNumber As String = ""
			Public PickupDepotID As Long
			Public DeliveryDepotID As Long
			Public DeliveryRunID As Long
			Public DeliveryDate As Date
			Public PhysStatus As eConsignOperStatus
			''' <summary>
			''' Set by GetConsignmentPlans. It stays Nothing when that fails, and the attach loops
			''' skip consignments whose list is Nothing.
			''' </summary>
			Public lstConsignmentTrackingID As List(Of Long)
			Public eCommonLocationRefType As e_LocationReferenceType
			''' <summary>
			''' The line-haul manifest found among the consignment's existing manifest lines, or 0
			''' when no such line remains after the scan.
			''' </summary>
			Public OnManifestID As Long
			Public eManifestType As e_ManifestType
			Public AutoPickup As Boolean
			Public AutoDelivery As Boolean
		End Class

		Public DeliveryRunID As Long
		Public DeliveryRunCode As String
		Public DeliveryRunDepotID As Long
		Public DeliveryDate As Date
		Public dicValidConsignment As Dictionary(Of e_ManifestJobType, List(Of ConsignDetail))
		Public dicTemplateNotFound As Dictionary(Of e_ManifestJobType, List(Of ConsignDetail))
		Public Sub New()
			dicValidConsignment = New Dictionary(Of e_ManifestJobType, List(Of ConsignDetail))
			dicTemplateNotFound = New Dictionary(Of e_ManifestJobType, List(Of ConsignDetail))
		End Sub
		''' <summary>
		''' Both dictionaries are still Nothing when this runs, so they are always created here and
		''' seeded with an empty list for the given job type.
		''' </summary>
		Public Sub New(eManJobType As e_ManifestJobType)
			If dicValidConsignment Is Nothing Then dicValidConsignment = New Dictionary(Of e_ManifestJobType, List(Of ConsignDetail))
			If dicTemplateNotFound Is Nothing Then dicTemplateNotFound = New Dictionary(Of e_ManifestJobType, List(Of ConsignDetail))
			dicValidConsignment.Add(eManJobType, New List(Of ConsignDetail))
			dicTemplateNotFound.Add(eManJobType, New List(Of ConsignDetail))
		End Sub
		''' <summary>
		''' Adds an empty list for the job type to both dictionaries when the key is missing. Repeat
		''' calls with the same value change nothing, so callers can index either dictionary by that
		''' type afterwards.
		''' </summary>
		Public WriteOnly Property SetManifestJobType As e_ManifestJobType
			Set(value As e_ManifestJobType)
				If dicTemplateNotFound.Keys.Contains(value) = False Then dicTemplateNotFound.Add(value, New List(Of ConsignDetail))
				If dicValidConsignment.Keys.Contains(value) = False Then dicValidConsignment.Add(value, New List(Of ConsignDetail))
			End Set
		End Property

	End Class
	''' <summary>
	''' Created by CreateManifestsWithDeliveryRuns when the caller passes Nothing. A reused instance
	''' keeps adding to its counters and message text. lstManifests holds each manifest ID only
	''' once.
	''' </summary>
	Public Class AutoManifestResults
		Public Property iConsignmentsProcessed As Integer
		Public Property iConsignmentsSkipped As Integer
		Public Property iConsignmentsError As Integer
		Public Property iConsignmentsCompleted As Integer
		Public Property lstManifests() As List(Of Long) = New List(Of Long)
		Public Property sMessage() As String = ""
	End Class
#End Region

#Region "AutoManifestConsignmentListing"
	''' <summary>
	''' Returns True only when CreateManifestsWithDeliveryRuns returns True. An exception, such as a
	''' column whose stored type differs from the one read below, is reported and gives False.
	''' </summary>
	Public Shared Function AutoManifestConsignmentListing(ByVal dtvConList As DataView _
																, ByVal typConnection As clsConnectionVars _
																, Optional typTaskHeader As cls_TaskHeader = Nothing _
																, Optional ByRef typAutoManifestResults As AutoManifestResults = Nothing) As Boolean
		Dim bOK = False
		Try
			Dim dtConList As DataTable = dtvConList.ToTable
			Dim lstExcludeStatusIDs As List(Of Integer)

			' Consignments in any of these operational states are never passed on for manifesting.
			lstExcludeStatusIDs = (From s In {eConsignOperStatus.Cancelled _
																, eConsignOperStatus.Delivered _
																, eConsignOperStatus.POD _
																, eConsignOperStatus.NoPOD _
																, eConsignOperStatus.AccountingOnly _
																, eConsignOperStatus.Exception _
																, eConsignOperStatus.StuckUp _
																, eConsignOperStatus.Runsheet _
																, eConsignOperStatus.WebDraft
															}
								Select CInt(s)).ToList

			' StatusValue is read as Decimal and cast to Integer to compare with the enum values.
			' Rows with no delivery run (0) are dropped here, and the SQL drops them again.
			Dim lstConsignIDs As List(Of Long) = (From r In dtConList.AsEnumerable
												 Where lstExcludeStatusIDs.Contains(CInt(r.Field(Of Decimal)("StatusValue"))) = False
												 Where r.Field(Of Long)("DeliveryRunID") > 0
												 Select r.Field(Of Long)("ID")).ToList()

			' Auto manifest consignments
			If CreateManifestsWithDeliveryRuns(lstConsignIDs, typConnection, typTaskHeader, typAutoManifestResults) = True Then bOK = True

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bOK
	End Function
#End Region

	''' <summary>
	''' Builds the SELECT for the given consignment IDs. The caller returns early on an empty list,
	''' because IN () would not be valid SQL. A date filter on the target day is added only when
	''' iDaysBeforeDelivery is above 0. Rows are sorted by run first, which the caller relies on to
	''' reload the run only when the run changes.
	''' </summary>
	Private Shared Function GetSQL_ConsignmentsWithManifestingInfo(ByVal lstConIDs As List(Of Long) _
																						, ByVal typConnection As clsConnectionVars _
																						, ByVal iDaysBeforeDelivery As Integer _
																						, ByVal iDaysInAdvanceDelivery As Integer _
																						, ByVal iDaysInAdvancePickup As Integer) As String
		Dim sSQL As String = ""
		Try
			sSQL &= " SELECT " & vbCrLf
			sSQL &= "	  Lines.* " & vbCrLf
			' Each ISNULL prefers the text for the current language and falls back to the base
			' table's value when no translated row exists.
			sSQL &= "	, ISNULL(DR_ML.Code, DR.Code) AS DeliveryRunCode" & vbCrLf
			sSQL &= "	, ISNULL(DR_ML.Description, DR.Description) AS DeliveryRunDesc " & vbCrLf
			sSQL &= "	, DR.DepotID AS DeliveryRunDepotID " & vbCrLf
			sSQL &= "	, ISNULL(PKDEP_ML.Code, PKDEP.Code) AS PickupDepotCode " & vbCrLf
			sSQL &= "	, ISNULL(PKDEP_ML.Name, PKDEP.Name) AS PickupDepotName " & vbCrLf
			sSQL &= "	, ISNULL(DELDEP_ML.Code, DELDEP.Code) AS DeliveryDepotCode " & vbCrLf
			sSQL &= "	, ISNULL(DELDEP_ML.Name, DELDEP.Name) AS DeliveryDepotName " & vbCrLf
			sSQL &= "	, PSTATUS.Code AS PhysicalStatusCode " & vbCrLf
			sSQL &= "	, PSTATUS.Description AS PhysicalStatusDesc " & vbCrLf
			' NumField1 of the status parameter is read by the caller as the eConsignOperStatus
			' value.
			sSQL &= "	, PSTATUS.Numfield1 AS PhysicalStatusEnum " & vbCrLf
			sSQL &= " FROM (" & vbCrLf

			sSQL &= "	SELECT " & vbCrLf
			sSQL &= "         CN.ID " & vbCrLf
			sSQL &= "		, CN.Consignment_Number " & vbCrLf
			sSQL &= "		, CN.Consignment_Reference " & vbCrLf
			sSQL &= "		, CN.DeliveryDate " & vbCrLf
			sSQL &= "		, CN.SenderID " & vbCrLf
			sSQL &= "		, CN.AutoPickup " & vbCrLf
			sSQL &= "		, CN.PickupDepotID " & vbCrLf
			sSQL &= "		, CN.DeliveryDepotID " & vbCrLf
			sSQL &= "		, CN.ReceiverID " & vbCrLf
			sSQL &= "		, CN.AutoDelivery " & vbCrLf
			sSQL &= "		, CN.PhysicalStatusID " & vbCrLf
			' Stock orders and auto-delivery consignments take the run, drop sequence and code
			' from the sender. All others take them from the receiver. These three CASE
			' expressions must keep the same condition so that the three values come from the same
			' party.
			sSQL &= "		, CASE WHEN CN.StockOrderID > 0 OR CN.AutoDelivery = 1 THEN Sndr.DeliveryRunID ELSE Rcvr.DeliveryRunID END AS DeliveryRunID " & vbCrLf
			sSQL &= "		, CASE WHEN CN.StockOrderID > 0 OR CN.AutoDelivery = 1 THEN Sndr.DropSequence ELSE Rcvr.DropSequence END AS DropSequence " & vbCrLf
			sSQL &= "  		, CASE WHEN CN.StockOrderID > 0 OR CN.AutoDelivery = 1 THEN Sndr.Code ELSE Rcvr.Code END AS SRCode " & vbCrLf
			sSQL &= "	FROM TMS_Consignment CN " & vbCrLf
			sSQL &= "	LEFT JOIN SenderReceiver Rcvr ON Rcvr.ID = CN.ReceiverID  " & vbCrLf
			sSQL &= "	LEFT JOIN SenderReceiver Sndr ON Sndr.ID = CN.SenderID " & vbCrLf
			sSQL &= "	WHERE CN.ID IN (" & String.Join(",", lstConIDs) & ") " & vbCrLf
			' The WHERE has three OR branches: no pre-delivery needed (filtered on DeliveryDate),
			' pre-delivery completed (filtered on PreDeliveryBookinDate) and auto delivery
			' (filtered on PickupDate). The parentheses opened here are closed by the ")" and "))"
			' appended further down.
			sSQL &= "	AND ((CN.RequiresPreDelivery = 0 "

			' With both settings above 0, the range runs from Today plus iDaysBeforeDelivery to
			' Today plus iDaysInAdvanceDelivery. On a Monday, values 1 and 3 select Tuesday to
			' Thursday. With only the first set, exactly that one day is used. With neither set,
			' this branch has no date filter.
			If iDaysBeforeDelivery > 0 And iDaysInAdvanceDelivery > 0 Then
				sSQL &= " AND CAST(CN.DeliveryDate AS Date) >= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery)) _
					 & " AND CAST(CN.DeliveryDate AS Date) <= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysInAdvanceDelivery))
			ElseIf iDaysBeforeDelivery > 0 Then
				sSQL &= " AND CAST(CN.DeliveryDate AS Date) = " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery))
			End If

			sSQL &= ")" & vbCrLf
			sSQL &= "        OR (CN.PreDeliveryCompleted = 1 AND CAST(PreDeliveryBookinDate AS Date) "

			If iDaysBeforeDelivery > 0 And iDaysInAdvanceDelivery > 0 Then
				sSQL &= " >= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery)) _
					 & " AND CAST(PreDeliveryBookinDate AS Date) <= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysInAdvanceDelivery))
			ElseIf iDaysBeforeDelivery > 0 Then
				sSQL &= " = " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery))
			Else
				' Unlike the other two branches, the pre-delivery branch always has a date filter.
				' With no day settings it keeps booking dates from today onward.
				sSQL &= " >= " & typConnection.dbcConnector.Date2SQL(Today)
			End If
			sSQL &= ")" & vbCrLf

			sSQL &= "	OR (CN.AutoDelivery = 1 "

			' The auto-delivery branch uses the pickup advance setting, not the delivery one, as
			' its upper bound.
			If iDaysBeforeDelivery > 0 And iDaysInAdvancePickup > 0 Then
				sSQL &= " AND CAST(CN.PickupDate AS Date) >= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery)) _
					 & " AND CAST(CN.PickupDate AS Date) <= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysInAdvancePickup))
			ElseIf iDaysBeforeDelivery > 0 Then
				sSQL &= " AND CAST(CN.PickupDate AS Date) = " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery))
			End If
			sSQL &= "))" & vbCrLf

			sSQL &= " ) AS Lines " & vbCrLf
			sSQL &= " LEFT JOIN DeliveryRun DR ON DR.ID = Lines.DeliveryRunID " & vbCrLf
			sSQL &= " LEFT JOIN DeliveryRun_ML DR_ML ON DR_ML.DeliveryRunID = DR.ID AND DR_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbCrLf

			sSQL &= " LEFT JOIN TMS_Depot PKDEP ON PKDEP.ID = Lines.PickupDepotID " & vbCrLf
			sSQL &= " LEFT JOIN TMS_Depot_ML PKDEP_ML ON PKDEP_ML.DepotID = PKDEP.ID AND PKDEP_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbCrLf

			sSQL &= " LEFT JOIN TMS_Depot DELDEP ON DELDEP.ID = Lines.DeliveryDepotID " & vbCrLf
			sSQL &= " LEFT JOIN TMS_Depot_ML DELDEP_ML ON DELDEP_ML.DepotID = DELDEP.ID AND DELDEP_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbCrLf

			sSQL &= " LEFT JOIN Param PSTATUS ON PSTATUS.Param = 'CONSIGN_OPER_STATUS' AND PSTATUS.ID = Lines.PhysicalStatusID " & vbCrLf

			sSQL &= " WHERE ISNULL(Lines.DeliveryRunID, 0) > 0 "
			sSQL &= " ORDER BY ISNULL(Lines.DeliveryRunID, 0) "

			' The secondary sort is on DeliveryDate or PickupDate, depending on which advance
			' setting is above 0. Drop sequence and then SR code always come last, so rows within
			' a run arrive in drop order.
			If iDaysInAdvanceDelivery > 0 Then
				sSQL &= ", DeliveryDate "
			ElseIf iDaysInAdvancePickup > 0 Then
				sSQL &= ", PickupDate "
			End If

			sSQL &= " , ISNULL(Lines.DropSequence, 0), ISNULL(Lines.SRCode, '') "

		Catch ex As Exception
			' On failure a statement naming this method is returned in place of the query, so the
			' caller still runs something through GetDataSet.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Does the whole auto-manifest run. It reads settings, loads and filters rows, groups them
	''' into chunks, builds a summary, asks the user to confirm unless a task header is given, and
	''' then attaches the consignments to a reused or new manifest per chunk. Every early exit jumps
	''' to EndTan and returns False.
	''' </summary>
	Private Shared Function CreateManifestsWithDeliveryRuns(ByVal lstConIDs As List(Of Long) _
																							, ByVal typConnection As clsConnectionVars _
																							, Optional typTaskHeader As cls_TaskHeader = Nothing _
																							, Optional ByRef typAutoManifestResults As AutoManifestResults = Nothing) As Boolean
		Dim bOK As Boolean = False
		Try
			Dim bUseTaskHeader As Boolean = IIf(typTaskHeader Is Nothing, False, True)
			Dim bExcludeBackorderConsignment As Boolean
			Dim clsDefaultValue = New clsDefaultValueVar(typConnection, "MANIFEST")
			' These day counts come from the MANIFEST default values and drive both the SQL date
			' windows and the DateEntered used when matching or creating manifests.
			Dim iDaysBeforeDelivery As Integer = clsDefaultValue.GetValue_DefaultValue("NUM_DAYS_BEFORE_AUTO_MANIFEST")
			Dim iDaysInAdvanceDelivery As Integer = clsDefaultValue.GetValue_DefaultValue("CREATE_NUM_DAYS_IN_ADVANCE")
			Dim iDaysInAdvancePickup As Integer = clsDefaultValue.GetValue_DefaultValue("CREATE_NUM_DAYS_IN_ADVANCE_PICKUP")
			Dim bHideValue = clsDefaultValue.GetValue_HideValue("NUM_DAYS_BEFORE_AUTO_MANIFEST")

			' When the hide flag is set and today is Friday, two days are added. A setting of 1
			' then targets Today plus 3, which is Monday.
			If iDaysBeforeDelivery > 0 And bHideValue = True Then
				Dim typDate = Today()
				If typDate.DayOfWeek = DayOfWeek.Friday Then
					iDaysBeforeDelivery += 2
				End If
			End If

			Dim iSequence As Integer
			Dim sSQL As String

			Dim sbMsgConsignment, sbMsgTemplate As String
			Dim lOnManifestID As Long

			Dim i, i1 As Integer
			Dim typManTmpl As cls_TMS_ManifestTemplate
			Dim typTrackingParams As clsTrackingParams
			Dim dtmDeliveryDate As Date
			Dim dtmPickupDate As Date
			Dim typCurrentDateTime As Date
			Dim dtmDateEntered As Date
			Dim mDelRun As New cls_DeliveryRun
			Dim lManifestStatus As Long
			Dim bAddToExisting As Boolean

			' the results of the run to be shown to user
			If typAutoManifestResults Is Nothing Then typAutoManifestResults = New AutoManifestResults

			' With no IDs, an interactive caller gets the "nothing to manifest" message. A
			' task-header run stays silent and returns False.
			If lstConIDs Is Nothing OrElse lstConIDs.Count = 0 Then
				If bUseTaskHeader = False Then
					typConnection.chlHandler.MLMsg_Handler("clsAutoManifest_2", MsgBoxStyle.OkOnly, "")
				End If

				GoTo EndTan
			End If

			' Create ManifestWithDeliveryRuns
			sSQL = GetSQL_ConsignmentsWithManifestingInfo(lstConIDs, typConnection, iDaysBeforeDelivery, iDaysInAdvanceDelivery, iDaysInAdvancePickup)
			Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
				Case TrueFalseErrorType.True
					If bUseTaskHeader = False Then
						typConnection.chlHandler.MLMsg_Handler("clsAutoManifest_2", MsgBoxStyle.OkOnly, "")
					End If

					GoTo EndTan

				' On a query error the connector's stored exception is reported and then cleared,
				' so a later call does not report it again.
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
																								, typConnection.dbcConnector.GetErrorException _
																								, MsgBoxStyle.Critical)
					typConnection.dbcConnector.ClearErrorException()

					GoTo EndTan
			End Select

			If clsClientPreferences.GetClientPrefDefaultID("PREVENT_AUTO_MANIFEST_BACKORDER", typConnection) = clsYesNoVar.Yes(typConnection) Then bExcludeBackorderConsignment = True

			Dim bUpdateDocumentDeliveryDates As Boolean = (clsDefaultValue.GetValue_DefaultValue("UPDATE_CN_DEL_DATE") = clsYesNoVar.Yes(typConnection))

			' create chunks of Delivery Run and list of Consignments
			Dim lstDelRunChunks As New List(Of DelRunChunk)

			' Each row passes several filters in turn: the run's time window, its existing
			' manifest lines, its planning records and its physical status. Only rows that pass
			' every filter reach a chunk. Continue For drops the row without counting it anywhere.
			For Each dr As DataRow In ds.Tables(0).Rows
				Dim typConsignDetail As New DelRunChunk.ConsignDetail

				' Existing manifest lines for this consignment. They decide below whether a
				' consignment already on a manifest is looked at again.
				Dim dvRows = clsManifestLine.GetManifestLinesAsDataRows(" ConsignmentID = " & dr("ID").ToString, typConnection, "")

				typConsignDetail.ID = dr("ID")
				typConsignDetail.DropSequence = dr("DropSequence")
				typConsignDetail.PhysStatus = dr("PhysicalStatusEnum")
				typConsignDetail.ConsignmentNumber = dr("Consignment_Number")
				typConsignDetail.DeliveryDepotID = dr("DeliveryDepotID")
				typConsignDetail.DeliveryDate = dr("DeliveryDate")
				typConsignDetail.PickupDepotID = dr("PickupDepotID")
				typConsignDetail.DeliveryRunID = dr("DeliveryRunID")
				typConsignDetail.AutoPickup = dr("AutoPickup")
				typConsignDetail.AutoDelivery = dr("AutoDelivery")

				' Rows are sorted by run, so the run record is fetched once per block of rows that
				' share a run ID.
				If mDelRun.ID <> typConsignDetail.DeliveryRunID Then
					mDelRun = clsDeliveryRun.GetDeliveryRun(typConsignDetail.DeliveryRunID, typConnection)
				End If

				typCurrentDateTime = DateTime.Now
				' Despite their names, these two values are the start and end of today's
				' auto-manifest time window. They default to the whole day, 00:00:00 to 23:59:59.
				dtmDeliveryDate = CDate(Format(typCurrentDateTime, "yyyy/MM/dd") & " 00:00:00")
				dtmPickupDate = CDate(Format(typCurrentDateTime, "yyyy/MM/dd") & " 23:59:59")

				' The run's time of day replaces each default when it is valid. With a window of
				' 06:00 to 14:00, a run at 15:30 skips every consignment on that run.
				If gcmlFunction.ValidDate(mDelRun.AutoManifestTimeFrom) = True Then
					dtmDeliveryDate = CDate(Format(typCurrentDateTime, "yyyy/MM/dd") & " " & Format(mDelRun.AutoManifestTimeFrom, "HH:mm:ss"))
				End If
				If gcmlFunction.ValidDate(mDelRun.AutoManifestTimeTo) = True Then
					dtmPickupDate = CDate(Format(typCurrentDateTime, "yyyy/MM/dd") & " " & Format(mDelRun.AutoManifestTimeTo, "HH:mm:ss"))
				End If
				If typCurrentDateTime < dtmDeliveryDate Or typCurrentDateTime > dtmPickupDate Then
					Continue For
				End If

				' Lines are scanned in ascending ManifestType order. A Delivery line, or a
				' Line_Haul line on an auto-delivery consignment, clears OnManifestID and ends the
				' scan. A Pickup line clears it and the scan goes on. A Line_Haul line on any
				' other consignment records that manifest. A consignment with lines is only kept
				' if a line-haul manifest ID is still set at the end.
				If dvRows.ToList.Count > 0 Then
					typConsignDetail.OnManifestID = 0
					For Each r In dvRows.OrderBy(Function(x) x.Field(Of Integer)("ManifestType"))
						Dim eLineStatus = clsParamVar.GetEnum(typConnection, "TRACKING_STATUS", r("LineStatusID"), ManageParameters.ReturnTypes.NumField1)

						Select Case CType(r("ManifestType"), e_ManifestType)
							Case e_ManifestType.Delivery
								typConsignDetail.OnManifestID = 0

								Exit For

							Case e_ManifestType.Pickup
								typConsignDetail.OnManifestID = 0

							Case e_ManifestType.Line_Haul
								If typConsignDetail.AutoDelivery = True Then
									typConsignDetail.OnManifestID = 0

									Exit For
								Else
									typConsignDetail.OnManifestID = r("ManifestID")
								End If
						End Select
					Next

					' A line-haul manifest is only followed up when pickup and delivery depots
					' differ. The consignment is kept only if that manifest is ForReview or
					' Closed, goes to the consignment's delivery depot, and the consignment is not
					' auto-delivery.
					If typConsignDetail.OnManifestID > 0 Then
						If typConsignDetail.PickupDepotID = typConsignDetail.DeliveryDepotID Then
							Continue For
						Else
							' checking for OnManifest status, the Consignments on this "ForReview" manifest will remain on that manifest, unless their Delivery Depots match the destination of the OnManifest and they are not being pickup
							Dim typOnManifest = clsTMS_Manifest.GetTMS_Manifest(typConsignDetail.OnManifestID, typConnection, True)
							If (typOnManifest._StatusNumeric = e_ManifestStatus.ForReview Or typOnManifest._StatusNumeric = e_ManifestStatus.Closed) And typOnManifest.ToDepotID = typConsignDetail.DeliveryDepotID Then
								If typConsignDetail.AutoDelivery = True Then
									Continue For
								End If
							Else
								Continue For
							End If
						End If
					Else
						Continue For
					End If
				End If

				' Fails when there are no open planning records or when they mix location types.
				' On success the tracking IDs to attach are filled in.
				If GetConsignmentPlans(typConnection, typConsignDetail, bExcludeBackorderConsignment) = False Then Continue For

				Dim eManJobType As e_ManifestJobType
				' Confirmed consignments are delivered locally only when they are picked up and
				' delivered at the same depot. Manifested and Arrived ones get a delivery line.
				' Entered ones get a pickup line unless the DO_NOT_AUTO_MANIFEST_PICKUPS setting
				' is Yes. Every other status is skipped. Each kept branch sets the job type to
				' Local.
				Select Case typConsignDetail.PhysStatus
					Case eConsignOperStatus.Confirmed
						If typConsignDetail.PickupDepotID <> typConsignDetail.DeliveryDepotID Then Continue For

						typConsignDetail.eManifestType = e_ManifestType.Delivery
						eManJobType = e_ManifestJobType.Local

					Case eConsignOperStatus.Manifested, eConsignOperStatus.Arrived
						typConsignDetail.eManifestType = e_ManifestType.Delivery
						eManJobType = e_ManifestJobType.Local

					Case eConsignOperStatus.Entered
						If clsDefaultValue.GetValue_DefaultValue("DO_NOT_AUTO_MANIFEST_PICKUPS") = clsYesNoVar.Yes(typConnection) Then
							Continue For
						Else
							typConsignDetail.eManifestType = e_ManifestType.Pickup
							eManJobType = e_ManifestJobType.Local
						End If

					Case Else
						Continue For
				End Select

				' The template is looked up for the run at the run's own depot. A template ID of 0
				' sends the consignment to the not-found list rather than dropping it, so it is
				' still reported in the summary.
				sSQL = GetManTemplateQuery(typConnection, eManJobType, typConsignDetail.DeliveryRunID, CLng(Val(dr("DeliveryRunDepotID").ToString)))
				typManTmpl = clsTMS_ManifestTemplate.GetTMS_Manifest(sSQL, typConnection)
				Dim lTemplateID As Long = typManTmpl.ID

				'ChunkFound?
				Dim lookup_dic = (From item In lstDelRunChunks Where item.DeliveryRunID = typConsignDetail.DeliveryRunID And item.DeliveryDate = typConsignDetail.DeliveryDate
													).FirstOrDefault

				Select Case lookup_dic Is Nothing OrElse lookup_dic.DeliveryRunID = 0
					Case True
						Dim dlrchnk = New DelRunChunk(eManJobType)

						dlrchnk.DeliveryRunID = typConsignDetail.DeliveryRunID
						dlrchnk.DeliveryRunDepotID = CLng(Val(dr("DeliveryRunDepotID").ToString))
						dlrchnk.DeliveryRunCode = dr("DeliveryRunCode").ToString
						dlrchnk.DeliveryDate = typConsignDetail.DeliveryDate.Date

						If lTemplateID = 0 Then
							dlrchnk.dicTemplateNotFound(eManJobType).Add(typConsignDetail)
						Else
							dlrchnk.dicValidConsignment(eManJobType).Add(typConsignDetail)
						End If

						lstDelRunChunks.Add(dlrchnk)

					Case Else
						' Makes sure the job-type key exists before indexing, because the chunk
						' may have been created for a different type.
						lookup_dic.SetManifestJobType = eManJobType

						If lTemplateID = 0 Then
							lookup_dic.dicTemplateNotFound(eManJobType).Add(typConsignDetail)
						Else
							lookup_dic.dicValidConsignment(eManJobType).Add(typConsignDetail)
						End If
				End Select
			Next
			sbMsgConsignment = ""
			sbMsgTemplate = ""

			' The manifest status ID used below when matching an existing manifest to add to.
			lManifestStatus = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 0, ManageParameters.ReturnTypes.NumField1)
			If clsDefaultValue.GetValue_DefaultValue("ADD_TO_EXISTING_MANIFEST") = clsYesNoVar.Yes(typConnection) Then bAddToExisting = True

			For Each itm In lstDelRunChunks
				' Both keys must exist, because the counts below index Local and Line_Haul
				' directly and a missing key would throw.
				itm.SetManifestJobType = e_ManifestJobType.Line_Haul	' to avoid error if line_haul keypair DNE
				itm.SetManifestJobType = e_ManifestJobType.Local			' to avoid error if local keypair DNE

				' A run with any valid consignment is listed with that count only. Its not-found
				' consignments are reported only for runs with no valid ones, so 3 valid and 2
				' missing shows just "3 consignment(s)".
				i = itm.dicValidConsignment(e_ManifestJobType.Local).Count + itm.dicValidConsignment(e_ManifestJobType.Line_Haul).Count
				i1 = itm.dicTemplateNotFound(e_ManifestJobType.Local).Count + itm.dicTemplateNotFound(e_ManifestJobType.Line_Haul).Count

				If i > 0 Then
					sbMsgConsignment &= String.Format("Delivery Run: {0}, {1} consignment(s)", itm.DeliveryRunCode, i) & vbCrLf
				ElseIf i1 > 0 Then
					If sbMsgTemplate = "" Then sbMsgTemplate &= vbCrLf
					sbMsgTemplate &= String.Format("(Delivery Run: {0}, missing Manifest template for {1} consignment(s))", itm.DeliveryRunCode, i1) & vbCrLf
				End If
			Next

			' These count chunks, not consignments. Each chunk is one run and date pair with at
			' least one valid consignment of that job type.
			Dim iDR_Count = (From f In lstDelRunChunks Where f.dicValidConsignment(e_ManifestJobType.Local).Count > 0).Count
			Dim iLH_Count = (From f In lstDelRunChunks Where f.dicValidConsignment(e_ManifestJobType.Line_Haul).Count > 0).Count

			Dim sMessage As String = ""

			If iDR_Count > 0 And iLH_Count > 0 Then
				sMessage = typConnection.chlHandler.GetMLMessage("clsAutoManifest_3", iDR_Count, iLH_Count)
			Else
				If iLH_Count > 0 Then
					sMessage = typConnection.chlHandler.GetMLMessage("clsAutoManifest_4", iLH_Count)
				ElseIf iDR_Count > 0 Then
					sMessage = typConnection.chlHandler.GetMLMessage("clsAutoManifest_5", iDR_Count)
				End If
			End If

			' An interactive user can cancel at this point, which returns False before any
			' manifest is touched. A task-header run records the summary and carries on.
			If iDR_Count > 0 Or iLH_Count > 0 Then
				If bUseTaskHeader = True Then
					typAutoManifestResults.sMessage &= vbCrLf & typConnection.chlHandler.GetMLMessage("clsAutoManifest_7", sMessage, sbMsgConsignment & sbMsgTemplate)
				Else
					If typConnection.chlHandler.MLMsg_Handler("clsAutoManifest_1", MsgBoxStyle.YesNo, sMessage, sbMsgConsignment & sbMsgTemplate) = MsgBoxResult.No Then
						GoTo EndTan
					End If
				End If
			Else
				' When no chunk has a valid consignment, the template message is shown
				' interactively and the method returns False.
				If bUseTaskHeader = False Then
					typConnection.chlHandler.MLMsg_Handler("clsAutoManifest_2", MsgBoxStyle.OkOnly, sbMsgTemplate)
				End If

				GoTo EndTan
			End If

			typTrackingParams = New clsTrackingParams(typConnection)

			For Each deliveryRunChunkTracking In lstDelRunChunks
				Dim typMan = New cls_TMS_Manifest
				Dim bNewManifest As Boolean = False
				Dim sMsgTable As String = ""

				' Chunks holding only template-not-found consignments get no manifest.
				If deliveryRunChunkTracking.dicValidConsignment(e_ManifestJobType.Local).Count = 0 And deliveryRunChunkTracking.dicValidConsignment(e_ManifestJobType.Line_Haul).Count = 0 Then Continue For

				iSequence = 0
				' Line-haul consignments are attached first, in drop order. The sequence only
				' advances by a consignment's tracking count when its attach succeeds.
				For Each itmDetail In deliveryRunChunkTracking.dicValidConsignment(e_ManifestJobType.Line_Haul).OrderBy(Function(x) x.DropSequence)
					If itmDetail.lstConsignmentTrackingID Is Nothing Then Continue For
					If clsTMS_Manifest.SetConsignmentToManifest(iSequence, itmDetail.lstConsignmentTrackingID, lOnManifestID, 0, itmDetail.eManifestType, typTrackingParams, typConnection, False) = True Then
						iSequence += itmDetail.lstConsignmentTrackingID.Count
					End If
				Next

				lOnManifestID = 0

				' With no advance setting the manifest is dated today. Otherwise it is dated
				' iDaysBeforeDelivery days before the chunk's delivery date, so a delivery on the
				' 10th with a setting of 1 gives the 9th.
				If iDaysInAdvanceDelivery = 0 Then ' Use todays date
					dtmDateEntered = Today()
				Else ' go back X number of days, from the Delivery Date
					dtmDateEntered = deliveryRunChunkTracking.DeliveryDate.AddDays(-1 * iDaysBeforeDelivery)
				End If

				' Looks for the newest manifest for this run, at the run's depot, entered on that
				' day, with the status above and no pick list printed yet. New lines then go after
				' its largest order position.
				If bAddToExisting = True Then
					Dim sWhere = " WHERE DeliveryRunID = " & deliveryRunChunkTracking.DeliveryRunID _
																	& " AND FromDepotID = " & deliveryRunChunkTracking.DeliveryRunDepotID _
																	& " AND ToDepotID = " & deliveryRunChunkTracking.DeliveryRunDepotID

					typMan = clsTMS_Manifest.GetTMS_Manifest(sWhere _
																							& " AND DateEntered > " & typConnection.dbcConnector.Date2SQL(dtmDateEntered) _
																							& " AND DateEntered < " & typConnection.dbcConnector.Date2SQL(dtmDateEntered.AddDays(1)) _
																							& " AND StatusID = " & lManifestStatus _
																							& " AND PickListPrintCount = 0 " _
																							& " ORDER BY ID DESC ", typConnection, True)

					lOnManifestID = typMan.ID
					If lOnManifestID > 0 Then
						iSequence = clsManifestLine.GetManifestLargestOrderPosition(lOnManifestID, typConnection)
						' This is the End of the manifest hence we need to set the <Next> sequence.
						iSequence += 1
					End If
				End If

				' When no manifest is reused, one is created from the run's Local template. A
				' missing template or a failed creation skips the chunk, and its consignments are
				' not counted.
				If lOnManifestID = 0 Then
					bNewManifest = True

					typManTmpl = clsTMS_ManifestTemplate.GetTMS_Manifest(GetManTemplateQuery(typConnection, e_ManifestJobType.Local, deliveryRunChunkTracking.DeliveryRunID, deliveryRunChunkTracking.DeliveryRunDepotID), typConnection)

					' this function creates a Manifest ID and assigns the template data to the manifest table
					If typManTmpl.ID > 0 Then
						If clsTMS_ManifestTemplate.CreateManifest(typManTmpl.ID, dtmDateEntered, typConnection, lOnManifestID, False) = True Then
							typMan = clsTMS_Manifest.GetTMS_Manifest(lOnManifestID, typConnection, True)
							iSequence = 0
						Else
							Continue For
						End If
					Else
						Continue For
					End If
				End If

				' Copied onto the manifest before UpdateDocumentDeliveryDates is called for it
				' after the lines are attached.
				typMan._UpdateDocumentDeliveryDates = bUpdateDocumentDeliveryDates
				If bNewManifest = True Then
					sMsgTable = "clsAutoManifest_6"
				Else
					sMsgTable = "clsAutoManifest_8"
				End If

				' Message key 6 is used for a newly created manifest and key 8 for one that is
				' added to.
				If bUseTaskHeader = True Then
					typAutoManifestResults.sMessage &= vbCrLf & typConnection.chlHandler.GetMLMessage(sMsgTable, typMan.ManifestNumber)
				Else
					typConnection.chlHandler.MLMsg_Handler(sMsgTable, MsgBoxStyle.Information, typMan.ManifestNumber)
				End If

				' Each success counts one processed consignment and moves the sequence on by its
				' number of tracking records. Starting at 5 with 2 records, the next consignment
				' starts at 7. A failure counts an error and leaves the sequence where it is.
				For Each itmDetail In deliveryRunChunkTracking.dicValidConsignment(e_ManifestJobType.Local).OrderBy(Function(x) x.DropSequence)
					If itmDetail.lstConsignmentTrackingID Is Nothing Then Continue For
					If clsTMS_Manifest.SetConsignmentToManifest(iSequence, itmDetail.lstConsignmentTrackingID, lOnManifestID, 0, itmDetail.eManifestType, typTrackingParams, typConnection, False) = True Then
						typAutoManifestResults.iConsignmentsProcessed += 1
						If bUseTaskHeader = True Then
							typAutoManifestResults.sMessage &= vbCrLf & vbTab & typConnection.chlHandler.GetMLMessage("clsAutoManifest_9", itmDetail.ConsignmentNumber)
						End If
					Else
						typAutoManifestResults.iConsignmentsError += 1
						Continue For
					End If

					iSequence += itmDetail.lstConsignmentTrackingID.Count
				Next

				If clsTMS_Manifest.UpdateDocumentDeliveryDates(typMan, typConnection, False) = False Then
					bOK = False
				End If

				' A manifest reached again, here or in an earlier call with the same results
				' object, is listed once.
				If typAutoManifestResults.lstManifests.Contains(typMan.ID) = False Then
					typAutoManifestResults.lstManifests.Add(typMan.ID)
				End If

			Next deliveryRunChunkTracking

			bOK = True

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
EndTan:
		Return bOK

	End Function

	''' <summary>
	''' Returns a WHERE clause that matches templates for the run whose from and to depots are both
	''' the run's depot. For Line_Haul, and for any other job type, it returns an empty string.
	''' </summary>
	Private Shared Function GetManTemplateQuery(ByVal typConnection As clsConnectionVars _
																							, ByVal eManJobType As e_ManifestJobType _
																							, ByVal lDeliveryRunID As Long _
																							, ByVal lDeliveryRunDepotID As Long) As String
		Dim sSQL As String = ""
		Try
			Select Case eManJobType
				Case e_ManifestJobType.Line_Haul
				Case e_ManifestJobType.Local
					sSQL = " WHERE DeliveryRunID = " & lDeliveryRunID.ToString
					sSQL &= " AND FromDepotID = " & lDeliveryRunDepotID.ToString
					sSQL &= " AND ToDepotID = " & lDeliveryRunDepotID.ToString
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL

	End Function

	''' <summary>
	''' Loads the consignment's planning records whose OutActualFlag is 0, with backorders excluded
	''' when asked. It returns True only when at least one exists and all share a single location
	''' reference type. That type and all their IDs are then written onto the passed consignment
	''' detail.
	''' </summary>
	Private Shared Function GetConsignmentPlans(ByVal typConnection As clsConnectionVars _
																							, ByRef typConDetails As DelRunChunk.ConsignDetail _
																							, ByVal bExcludeBackorders As Boolean) As Boolean
		Dim bOK = False
		Try
			Dim lstPlanning As List(Of cls_TMS_ConsignmentPlanning) = clsConsignmentPlanning.GetConsignmentPlanning("WHERE ConsignmentID = " & typConDetails.ID _
																																														 & " AND OutActualFlag = 0 " _
																																				 , typConnection, bExcludeBackorders)
			If lstPlanning Is Nothing OrElse lstPlanning.Count = 0 Then Exit Try

			Dim lstLocationTypeIDs As List(Of Long) = (From fld In lstPlanning Select fld.LocationReferenceTypeID Distinct).ToList
			' Mixed location types make the consignment ineligible. The detail's tracking list is
			' left unset, so nothing from it is attached.
			If lstLocationTypeIDs.Count <> 1 Then
				bOK = False
				Exit Try
			End If

			typConDetails.eCommonLocationRefType = clsParamVar.GetEnum(typConnection, "TRACKING_LOCATION", lstLocationTypeIDs.First, ManageParameters.ReturnTypes.NumField1)

			typConDetails.lstConsignmentTrackingID = New List(Of Long)
			typConDetails.lstConsignmentTrackingID = (From fld In lstPlanning Select fld.ID).ToList()

			bOK = True
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bOK
	End Function

End Class
