' Groups consignments by receiver and merges each group into a consolidated parent consignment.
' The parent is either an open parent found by a database query or a new parent built from
' configured defaults. One of two collect functions, working from a consignment list or from a
' manifest, builds a ReceiverInfo per receiver and asks DoesOpenConsolidatedConsignmentExist for a
' parent to reuse. CreateConsolidateInnerMessage summarises that dictionary for the user, and
' CreateConsolidatedConsignments acts on it: it copies each child's lines onto the parent through
' AddChildLinesToParent and marks the child as consolidated. ReconcileChildChangesInParent later
' pushes edits made on a child back onto its parent lines, and DeconstructParentConsignment
' cancels a parent and releases its children in one transaction. Errors go to the connection's
' handler instead of being thrown, so callers see each function's default return value.
Imports DBConnector
Imports CentralHandlerLibrary
Imports System.Reflection
Imports AdvancedTextBox
''' <summary>
''' Every method is Shared and no field is kept between calls, so all state travels in the
''' ReceiverInfo and ParentInfo objects and in the database.
''' </summary>
Public Class clsConsolidatedConsignmentFunction


	''' <summary>
	''' Looks at records flagged as ReadyToAdd to work out which consignments could be added to a consolidated parent.( if a new consolidated parent con is needed it will also store details of it so the con can be created)
	''' </summary>
	''' <param name="dtvItems">A datview of con info including IsConsolidatedParent and ReadyToAdd Columns</param>
	''' <param name="typConnection"></param>
	''' <returns>a dict of the consignment receivers with info about if they already have a parent con to add to.</returns>
	Public Shared Function CollectReadyConsignmentItems(ByVal dtvItems As DataView, ByVal typConnection As clsConnectionVars) As Dictionary(Of Long, ReceiverInfo)
		' The result is created before the Try, so a caught error still returns whatever receivers
		' were gathered up to that point instead of Nothing.
		CollectReadyConsignmentItems = New Dictionary(Of Long, ReceiverInfo)
		Try

			' Reuse is limited to parents entered on the current day, which the query tests with a
			' day-level DATEDIFF against DateEntered.
			Dim iMergeOntoParentRules As enumMergeOntoParentRules = enumMergeOntoParentRules.OnlyWhenCreatedToday

			For Each drvItem As DataRowView In dtvItems
				' Cancelled rows never join a group. No other column is tested here, so the view's
				' own RowFilter decides which of the remaining rows are grouped.
				If drvItem("StatusValue") = eConsignOperStatus.Cancelled Then Continue For
				Dim lReceiverID As Long = drvItem("ReceiverID")
				' There is one entry per receiver. A repeat row only bumps the count and appends
				' its ID, so three rows for receiver 42 give NumberOfChildrenReadyToAdd = 3 and
				' three ChildIDs.
				If CollectReadyConsignmentItems.Keys.Contains(lReceiverID) Then
					With CollectReadyConsignmentItems.Item(lReceiverID)
						.NumberOfChildrenReadyToAdd += 1
						.ChildIDs.Add(drvItem("ID"))
					End With
				Else
					Dim typReceiverInfo As New ReceiverInfo
					With typReceiverInfo
						.ReceiverID = lReceiverID
						.NumberOfChildrenReadyToAdd = 1
						.ReceiverName = drvItem("ReceiverName")
						.ChildIDs.Add(drvItem("ID"))
						' A parent ID of zero means "create a new parent". Both
						' CreateConsolidateInnerMessage and CreateConsolidatedConsignments branch
						' on this value.
						.ConsolidatedParentID = 0
						.ConsolidatedParentConNote = ""
					End With
					CollectReadyConsignmentItems.Add(lReceiverID, typReceiverInfo)
				End If
			Next
			' This second pass only changes fields of the ReceiverInfo objects, never the
			' dictionary's keys, so enumerating the dictionary while doing it is allowed.
			For Each pair As KeyValuePair(Of Long, ReceiverInfo) In CollectReadyConsignmentItems
				' In VB a Dim without an initializer inside a loop keeps its previous value. That
				' causes no harm here because the ByRef callee sets it to zero before querying.
				Dim lConsolidatedID As Long
				Dim sParentConNote As String = ""
				Dim bParentExists As Boolean = DoesOpenConsolidatedConsignmentExist(typConnection, pair.Key, iMergeOntoParentRules, lConsolidatedID, sParentConNote)
				If bParentExists Then
					pair.Value.ConsolidatedParentID = lConsolidatedID
					pair.Value.ConsolidatedParentConNote = sParentConNote
				End If
			Next
		Catch ex As Exception
			' On any exception the error is reported and the dictionary built so far is returned.
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Works like CollectReadyConsignmentItems but reads manifest rows: it takes IDs from the
	''' ConsignmentID column, keeps each DataRowView in ManifestRows, and drops a receiver that has
	''' a single consignment and no parent on this manifest.
	''' </summary>
	Public Shared Function CollectReadyManifestItems(ByVal lManifestID As Long, ByVal dtvItems As DataView, ByVal typConnection As clsConnectionVars) As Dictionary(Of Long, ReceiverInfo)
		CollectReadyManifestItems = New Dictionary(Of Long, ReceiverInfo)
		Try

			' A parent can be reused only if it already has a line on manifest lManifestID.
			Dim iMergeOntoParentRules As enumMergeOntoParentRules = enumMergeOntoParentRules.OnlyIfOnTheSameManifest

			For Each drvItem As DataRowView In dtvItems
				' Rows that are parents themselves are skipped, so a parent is never grouped as a
				' child of another parent.
				If drvItem("IsConsolidatedParent") = 1 Then Continue For
				' The column is optional in the view. AndAlso stops the row from being read when
				' the column is absent, which would otherwise throw.
				If dtvItems.Table.Columns.Contains("IsChildWithParentOnThisManifest") AndAlso drvItem("IsChildWithParentOnThisManifest") = 1 Then Continue For

				' Only lines of delivery manifests are consolidated.
				If drvItem("ManifestType") <> e_ManifestType.Delivery Then Continue For

				Dim lReceiverID As Long = drvItem("ReceiverID")
				If CollectReadyManifestItems.Keys.Contains(lReceiverID) Then
					With CollectReadyManifestItems.Item(lReceiverID)
						.NumberOfChildrenReadyToAdd += 1
						.ChildIDs.Add(drvItem("ConsignmentID"))
						' The row view is stored so the caller can reach the manifest row behind
						' each grouped consignment.
						.ManifestRows.Add(drvItem)
					End With
				Else
					Dim typReceiverInfo As New ReceiverInfo
					With typReceiverInfo
						.ReceiverID = lReceiverID
						.NumberOfChildrenReadyToAdd = 1
						.ReceiverName = drvItem("ReceiverName")
						.ChildIDs.Add(drvItem("ConsignmentID"))
						.ManifestRows.Add(drvItem)
						.ConsolidatedParentID = 0
						.ConsolidatedParentConNote = ""
					End With
					CollectReadyManifestItems.Add(lReceiverID, typReceiverInfo)
				End If
			Next

			' Keys to drop are gathered first and removed after the loop, because removing from a
			' Dictionary while enumerating it throws InvalidOperationException.
			Dim lstToRemove As New List(Of Long)
			For Each pair As KeyValuePair(Of Long, ReceiverInfo) In CollectReadyManifestItems
				Dim lConsolidatedID As Long
				Dim sParentConNote As String = ""
				Dim bParentExists As Boolean = DoesOpenConsolidatedConsignmentExist(typConnection, pair.Key, iMergeOntoParentRules, lConsolidatedID, sParentConNote, lManifestID)
				If bParentExists Then
					pair.Value.ConsolidatedParentID = lConsolidatedID
					pair.Value.ConsolidatedParentConNote = sParentConNote
				ElseIf pair.Value.NumberOfChildrenReadyToAdd = 1 Then
					'If we don't have two or more consignments going to the same place, no point in consolidating.
					lstToRemove.Add(pair.Key)
				End If
			Next
			For Each lReceiverID As Long In lstToRemove
				CollectReadyManifestItems.Remove(lReceiverID)
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Reads the ReceiverInfo setup in CollectReadyConsignmentItems and creates a message re the consignments that will get created or added to existing
	''' </summary>
	''' <param name="glReceiverInfo"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Public Shared Function CreateConsolidateInnerMessage(ByVal glReceiverInfo As Dictionary(Of Long, ReceiverInfo), ByVal typConnection As clsConnectionVars) As String
		' A Nothing or empty dictionary yields an empty string.
		CreateConsolidateInnerMessage = ""
		Try
			If glReceiverInfo Is Nothing OrElse glReceiverInfo.Count = 0 Then Exit Function
			For Each pair As KeyValuePair(Of Long, ReceiverInfo) In glReceiverInfo
				' A separator goes before every entry except the first, giving for example "A -
				' Add 2 consignments to existing: X," then a newline, then "B - Create new with 3
				' consignments".
				If CreateConsolidateInnerMessage <> "" Then CreateConsolidateInnerMessage = CreateConsolidateInnerMessage & "," & vbNewLine
				' A positive parent ID picks the "add to existing" wording. Zero, set by the
				' collectors when no parent was found, picks "create new".
				If pair.Value.ConsolidatedParentID > 0 Then
					CreateConsolidateInnerMessage = CreateConsolidateInnerMessage & pair.Value.ReceiverName & " - Add " & pair.Value.NumberOfChildrenReadyToAdd & " consignments to existing: " & pair.Value.ConsolidatedParentConNote
				Else
					CreateConsolidateInnerMessage = CreateConsolidateInnerMessage & pair.Value.ReceiverName & " - Create new with " & pair.Value.NumberOfChildrenReadyToAdd & " consignments"
				End If
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function


	''' <summary>
	''' Cancels a consolidated parent and detaches its children in one database transaction. It
	''' returns True only when the status change, both updates and the commit all succeed. It
	''' returns False when the parent's status blocks it, when the user declines, or on any failure.
	''' </summary>
	Public Shared Function DeconstructParentConsignment(ByVal lConsolidatedParentID As Long, ByVal typConnection As clsConnectionVars) As Boolean
		DeconstructParentConsignment = False
		Try

			Dim sSQL As String = ""
			' The parent is loaded so its current statuses can be read. These statuses, captured
			' before the parent is cancelled, are what the children receive.
			Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(lConsolidatedParentID, typConnection, True)
			Dim lPhysicalStatusID As Long = typConsignment.PhysicalStatusID
			Dim lFinancialStatusID As Long = typConsignment.FinancialStatusID

			' Parents that are manifested, delivered, cancelled, POD, no-POD or arrived cannot be
			' taken apart. The message shows the status description, looked up from the status ID
			' through its enum value.
			If lPhysicalStatusID = clsConsignmentStatusVar.StatusID_Manifested _
			Or lPhysicalStatusID = clsConsignmentStatusVar.StatusID_Delivered _
			Or lPhysicalStatusID = clsConsignmentStatusVar.StatusID_Cancelled _
			Or lPhysicalStatusID = clsConsignmentStatusVar.StatusID_POD _
			Or lPhysicalStatusID = clsConsignmentStatusVar.StatusID_NoPOD _
			Or lPhysicalStatusID = clsConsignmentStatusVar.StatusID_Arrived Then
				typConnection.chlHandler.MLMsg_Handler("clsConsolidatedConsignmentFunction_3", MsgBoxStyle.Exclamation, {clsConsignmentStatusVar.GetValue(clsConsignmentStatusVar.GetEnumValue(lPhysicalStatusID, typConnection), ManageParameters.ReturnTypes.Description, typConnection)})
				Return False
			End If

			' The user must confirm. Any answer other than OK leaves with False before a
			' transaction is started.
			If typConnection.chlHandler.MLMsg_Handler("clsConsolidatedConsignmentFunction_2", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question) <> MsgBoxResult.Ok Then Exit Function

			' All writes below run inside this transaction, so they are committed or rolled back
			' together.
			If typConnection.dbcConnector.BeginTransaction() = False Then
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Exit Function
			End If

			' The preference is compared with the ID of the Yes parameter. When it is Yes, the
			' children also lose their IsConsolidatedChild flag.
			Dim bChildrenOnlyWithParent As Boolean = clsClientPreferences.GetClientPrefDefaultID("CHILDREN_ONLY_WITH_PARENT", typConnection) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID)

			' The parent is set to cancelled both operationally and financially before the
			' children are reset.
			DeconstructParentConsignment = clsConsignment.UpdateConsigmmentStatus(lConsolidatedParentID, eConsignOperStatus.Cancelled, typConnection, eConsignFinStatus.Cancelled, True)

			'1. Reset all children (Any row where ConsolidatedParentID=Parent ID).  Set ConsolidatedParentID to zero
			'2. Reset all children (set IsConsolidatedChild to no(_YES_NO, 0) for all children if Children should not be in the view of the Manifested (2) consignments otherwise don't set IsConsolidatedChild to no.
			sSQL = " UPDATE TMS_Consignment "
			' Children take the parent's physical and financial status as it was before
			' cancellation. For example, a Confirmed parent leaves its children Confirmed, not
			' Cancelled.
			sSQL &= " SET ConsolidatedParentID = 0 "
			sSQL &= "     ,PhysicalStatusID = " & lPhysicalStatusID.ToString
			sSQL &= "     ,FinancialStatusID = " & lFinancialStatusID.ToString
			If bChildrenOnlyWithParent Then
				sSQL &= "     ,IsConsolidatedChild = 0 "
			End If
			sSQL &= " WHERE ConsolidatedParentID = " & lConsolidatedParentID.ToString

			' AndAlso skips the update once an earlier step has failed, so the transaction is not
			' written to further.
			DeconstructParentConsignment = DeconstructParentConsignment AndAlso typConnection.dbcConnector.ExecTransaction(sSQL)


			'3. Set ChildCNItemLineID to Zero for all items on the Parent
			sSQL = " UPDATE TMS_CNItemLine SET ChildCNItemLineID = 0 WHERE ID in ( SELECT TMS_CNItemLine.ID FROM TMS_CNItemLine JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID  "
			sSQL &= "WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsolidatedParentID & ")"
			DeconstructParentConsignment = DeconstructParentConsignment AndAlso typConnection.dbcConnector.ExecTransaction(sSQL)

			' The commit is attempted only if every step succeeded. Any failure, including a
			' failed commit, falls through to the rollback.
			If DeconstructParentConsignment Then DeconstructParentConsignment = typConnection.dbcConnector.CommitTransaction

			' Any failed step or failed commit rolls back every change, including the parent's
			' cancellation, and reports the connector's last error.
			If DeconstructParentConsignment = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Reads the ReceiverInfo setup in CollectReadyConsignmentItems and creates consolidated con and/or adds children
	''' </summary>
	''' <param name="glReceiverInfo"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Public Shared Function CreateConsolidatedConsignments(ByVal glReceiverInfo As Dictionary(Of Long, ReceiverInfo), ByVal typConnection As clsConnectionVars) As Boolean
		' Passes Nothing for the parent list; the full overload assigns a new list to it, and that
		' list is then dropped.
		Return CreateConsolidatedConsignments(glReceiverInfo, typConnection, Nothing)
	End Function

	''' <summary>
	''' Reads the ReceiverInfo setup in CollectReadyConsignmentItems and creates consolidated con and/or adds children
	''' </summary>
	''' <param name="glReceiverInfo"></param>
	''' <param name="typConnection"></param>
	''' <param name="lstNewParents">Created/Updated Consolidated consignments</param>
	''' <returns></returns>
	Public Shared Function CreateConsolidatedConsignments(ByVal glReceiverInfo As Dictionary(Of Long, ReceiverInfo), ByVal typConnection As clsConnectionVars, ByRef lstNewParents As List(Of ParentInfo)) As Boolean
		' Without a manifest, every new parent takes the default sender and the receiver key
		' directly.
		Return CreateConsolidatedConsignments(glReceiverInfo, typConnection, lstNewParents, Nothing, Nothing)
	End Function

	''' <summary>
	''' Reads the ReceiverInfo setup in CollectReadyConsignmentItems and creates consolidated con and/or adds children
	''' </summary>
	''' <param name="glReceiverInfo"></param>
	''' <param name="typConnection"></param>
	''' <param name="lstNewParents">Created/Updated Consolidated consignments</param>
	''' <param name="typManifest">The manifest consignments are being added to</param>
	''' <returns></returns>
	Public Shared Function CreateConsolidatedConsignments(ByVal glReceiverInfo As Dictionary(Of Long, ReceiverInfo), ByVal typConnection As clsConnectionVars, ByRef lstNewParents As List(Of ParentInfo), ByVal typManifest As cls_TMS_Manifest) As Boolean
		' Supplies Nothing for the suburb lookup. The full overload reads that lookup only when a
		' new parent's pickup depot differs from the manifest's destination depot.
		Return CreateConsolidatedConsignments(glReceiverInfo, typConnection, lstNewParents, typManifest, Nothing)
	End Function

	''' <summary>
	''' Reads the ReceiverInfo setup in CollectReadyConsignmentItems and creates consolidated con and/or adds children
	''' </summary>
	''' <param name="glReceiverInfo"></param>
	''' <param name="typConnection"></param>
	''' <param name="lstNewParents">Created/Updated Consolidated consignments</param>
	''' <param name="typManifest">The manifest consignments are being added to</param>
	''' <param name="dtsSuburbLookup">The list of Sender suburbs to pick from</param>
	''' <returns></returns>
	Public Shared Function CreateConsolidatedConsignments(ByVal glReceiverInfo As Dictionary(Of Long, ReceiverInfo), ByVal typConnection As clsConnectionVars, ByRef lstNewParents As List(Of ParentInfo), ByVal typManifest As cls_TMS_Manifest, ByVal dtsSuburbLookup As DataSet) As Boolean
		' A child write that fails exits at once with False. Otherwise the value left is that of
		' the last write made for the last receiver.
		CreateConsolidatedConsignments = False
		Try
			' A Nothing or empty dictionary returns False and leaves lstNewParents as the caller
			' passed it.
			If glReceiverInfo Is Nothing OrElse glReceiverInfo.Count = 0 Then Exit Function
			' A new list replaces the caller's list, so parents from an earlier call are not kept.
			lstNewParents = New List(Of ParentInfo)
			Dim objParentConsign As cls_TMS_Consignment

			' This defaults group supplies the default sender and default customer for new
			' parents.
			Dim typDefs As New clsDefaultValueVar(typConnection, "CONSOLIDATED_CONSIGNMENT")
			Dim lSender As Long
			Dim lCustomer As Long
			' Holds the existing parent's tracking rows from before its new children are added. At
			' the end it is used to strip those rows from ParentInfo.dtvTracking.
			Dim dtvConTracking As DataView = Nothing
			Dim bSpecialReqs As Boolean = False


			For Each pair As KeyValuePair(Of Long, ReceiverInfo) In glReceiverInfo
				' Reset for each receiver, so the parent's special-requirements flag reflects only
				' this receiver's children.
				bSpecialReqs = False
				If pair.Value.ConsolidatedParentID > 0 Then
					objParentConsign = clsConsignment.GetConsignment(pair.Value.ConsolidatedParentID, typConnection)
					objParentConsign.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(objParentConsign.ID, typConnection)
					' The tracking snapshot is taken before any child lines are appended.
					dtvConTracking = clsConsignmentPlanning.GetConsignmentPlanningForManifest(objParentConsign.ID, "", e_LocationReferenceType.Warehouse_Depot, typConnection)

					'Set the parent consignment values as they should be
					For Each lChildConsignID As Long In pair.Value.ChildIDs
						Dim objChildConsign As cls_TMS_Consignment = clsConsignment.GetConsignment(lChildConsignID, typConnection)
						objChildConsign.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(lChildConsignID, typConnection)

						' The child's extra charges are read before the child is changed, then
						' written back by PopulateExtraChargeLines after it is marked as a child.
						Dim sData As DataSet = clsConsignmentExtraCharge.GetConsignmentExtraCharges(objChildConsign, typConnection)

						If objChildConsign.IsSpecialRequirements = YesNoType.Yes Then bSpecialReqs = True
						' True selects append mode: the copied item lines are rebuilt from the
						' child's item rows in the database.
						AddChildLinesToParent(typConnection, objParentConsign, objChildConsign, True)
						objChildConsign.IsConsolidatedChild = YesNoType.Yes
						objChildConsign.ConsolidatedParentID = objParentConsign.ID
						CreateConsolidatedConsignments = clsConsignmentExtraCharge.PopulateExtraChargeLines(sData, objChildConsign, typConnection)
						If CreateConsolidatedConsignments = False Then Exit Function

						' With this flag set, ReconcileChildChangesInParent returns True without
						' touching the parent, so saving the child does not rewrite the parent
						' while it is being built.
						objChildConsign._ConstructingConsolidatedConsignment = True
						CreateConsolidatedConsignments = clsConsignment.UpdateConsignment(objChildConsign, typConnection)
						If CreateConsolidatedConsignments = False Then Exit Function
					Next
					' The flag is set from this batch only, so it replaces whatever the existing
					' parent held before.
					objParentConsign.IsSpecialRequirements = clsCommonFunctions.BooleanToYesNo(bSpecialReqs, typConnection)

					' Status IDs are looked up from the parameter tables through NumField1 instead
					' of using the enum values directly. The reused parent goes back to
					' financially Entered and physically Confirmed.
					objParentConsign.FinancialStatusID = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Entered, ManageParameters.ReturnTypes.NumField1)
					objParentConsign.PhysicalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Confirmed, ManageParameters.ReturnTypes.NumField1)
					objParentConsign.LastUserID = typConnection.chlHandler.UserID
					' The parent is flagged zero-cost and already priced.
					objParentConsign.ZeroCostConsignment = YesNoType.Yes
					objParentConsign.PricedOK = YesNoType.Yes

					objParentConsign._ConstructingConsolidatedConsignment = True
					CreateConsolidatedConsignments = clsConsignment.UpdateConsignment(objParentConsign, typConnection)

				Else
					' Val turns a blank or non-numeric default into 0, which the next check
					' catches.
					lSender = Val(typDefs.GetValue("DEF_CONSOLIDATED_SENDER", clsDefaultValueVar.EnumReturnValue.DefaultValue))
					lCustomer = Val(typDefs.GetValue("DEF_CONSOLIDATED_CUSTOMER", clsDefaultValueVar.EnumReturnValue.DefaultValue))
					' In VB, And binds tighter than Or, so this reads as (no manifest And no
					' sender) Or no customer. A missing customer always stops. A missing sender
					' stops only when no manifest is given.
					If typManifest Is Nothing And lSender < 1 Or lCustomer < 1 Then
						Dim sMissingDefaults As String
						sMissingDefaults = typDefs.GetValue("DEF_CONSOLIDATED_SENDER", clsDefaultValueVar.EnumReturnValue.Description)
						sMissingDefaults &= vbNewLine
						sMissingDefaults &= typDefs.GetValue("DEF_CONSOLIDATED_CUSTOMER", clsDefaultValueVar.EnumReturnValue.Description)
						typConnection.chlHandler.MLMsg_Handler("clsConsolidatedConsignmentFunction_8", MsgBoxStyle.Exclamation, {sMissingDefaults})
						Return False
					End If

					' The new parent is built in memory, inserted, and then updated again once its
					' children are attached.
					objParentConsign = New cls_TMS_Consignment
					SetNewConsignDefaults(objParentConsign, typConnection)
					objParentConsign.IsConsolidatedParent = YesNoType.Yes
					' The debtor is always the default consolidated customer, with its details
					' filled in by PopulateDebtor.
					objParentConsign.DebtorID = lCustomer
					clsConsignment.PopulateDebtor(objParentConsign, typConnection)

					' With a manifest, the sender may become a manual address at the manifest's
					' destination depot instead of the default sender.
					If Not typManifest Is Nothing Then
						Dim typDepot As cls_TMS_Depot = clsTMS_Depot.GetTMS_Depot(typManifest.ToDepotID, typConnection)
						objParentConsign.SenderID = lSender
						clsConsignment.PopulateSender(lSender, objParentConsign, Nothing, typConnection)
						objParentConsign.SenderManAddress = 0
						objParentConsign.ReceiverID = pair.Key
						clsConsignment.PopulateReceiver(pair.Key, objParentConsign, Nothing, typConnection)

						clsConsignment.PopulateAreaDepots(objParentConsign, typConnection)


						' When the depot from the default sender's area already matches the
						' manifest's destination depot, the default sender is kept and the address
						' lookup is skipped by jumping to the label.
						If typDepot.ID = objParentConsign.PickupDepotID Then
							GoTo skilets
						End If
						Dim typSenderAddress As New cls_Address
						clsAddress.GetAddress(typConnection, typDepot.AddressID, typSenderAddress)

						' The first table of the lookup is filtered on the destination depot
						' address's suburb and postcode, each passed through the connector's
						' Str2RowFilter.
						Dim vwSenderSuburbs As New DataView(dtsSuburbLookup.Tables(0))
						Dim sRowFilter As String = ""

						' The sender ID is cleared so that the depot address can be stored as a
						' manual sender address.
						objParentConsign.SenderID = 0
						clsConsignment.PopulateSender(0, objParentConsign, Nothing, typConnection)
						sRowFilter = "Suburb = " & typConnection.dbcConnector.Str2RowFilter(typSenderAddress.Suburb)
						sRowFilter &= " AND Postcode = " & typConnection.dbcConnector.Str2RowFilter(typSenderAddress.Postcode)
						vwSenderSuburbs.RowFilter = sRowFilter
						' Exactly one matching suburb row is required. Zero or several return
						' False before anything is inserted for this receiver, although parents
						' for earlier receivers have already been written.
						If vwSenderSuburbs.Count = 1 Then
							objParentConsign.SenderManAddress = 1
							objParentConsign.SenderAddress = typSenderAddress.Clone(typConnection)
							objParentConsign.SenderName = typDepot.Name
							' The sender area comes from the matched suburb row, and the depots
							' are then recalculated from it.
							objParentConsign.SenderAreaID = vwSenderSuburbs.Item(0)("PickupDeliveryAreaID")
							clsConsignment.PopulateAreaDepots(objParentConsign, typConnection)
						Else
							Return False
						End If
					Else
						objParentConsign.SenderID = lSender
						clsConsignment.PopulateSender(lSender, objParentConsign, Nothing, typConnection)
						objParentConsign.SenderManAddress = 0
						objParentConsign.ReceiverID = pair.Key
						clsConsignment.PopulateReceiver(pair.Key, objParentConsign, Nothing, typConnection)
						clsConsignment.PopulateAreaDepots(objParentConsign, typConnection)
					End If
skilets:

					' The charge zone is set only after the sender and receiver are final.
					clsConsignment.SetChargeZone(objParentConsign, typConnection)
					objParentConsign.FinancialStatusID = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Entered, ManageParameters.ReturnTypes.NumField1)
					objParentConsign.PhysicalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Entered, ManageParameters.ReturnTypes.NumField1)
					' The parent is inserted as Entered and moved to Confirmed later, once its
					' children are attached.
					objParentConsign._PhysicalStatusValue = eConsignOperStatus.Entered

					' The insert gives the parent its ID. That ID is needed for each child's
					' ConsolidatedParentID and for the ConsignmentID of each copied line.
					CreateConsolidatedConsignments = clsConsignment.InsertConsignment(objParentConsign, typConnection, , , True)
					If CreateConsolidatedConsignments = False Then Exit Function

					For Each lChildConsignID As Long In pair.Value.ChildIDs
						Dim objChildCon As cls_TMS_Consignment = clsConsignment.GetConsignment(lChildConsignID, typConnection)
						objChildCon.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(lChildConsignID, typConnection)
						Dim sData As DataSet = clsConsignmentExtraCharge.GetConsignmentExtraCharges(objChildCon, typConnection)


						If objChildCon.IsSpecialRequirements = YesNoType.Yes Then bSpecialReqs = True
						' False selects new-parent mode: the cloned item lines are renumbered and
						' linked to the child's items through ChildCNItemLineID.
						AddChildLinesToParent(typConnection, objParentConsign, objChildCon, False)
						objChildCon.IsConsolidatedChild = YesNoType.Yes
						objChildCon.ConsolidatedParentID = objParentConsign.ID

						CreateConsolidatedConsignments = clsConsignmentExtraCharge.PopulateExtraChargeLines(sData, objChildCon, typConnection)
						If CreateConsolidatedConsignments = False Then Exit Function

						objChildCon._ConstructingConsolidatedConsignment = True
						CreateConsolidatedConsignments = clsConsignment.UpdateConsignment(objChildCon, typConnection)
						If CreateConsolidatedConsignments = False Then Exit Function

						'set receiver to that of the children
						objParentConsign.ReceiverID = objChildCon.ReceiverID
						objParentConsign.ReceiverName = objChildCon.ReceiverName
						objParentConsign.ReceiverAreaID = objChildCon.ReceiverAreaID
						objParentConsign.ReceiverAddressID = objChildCon.ReceiverAddressID
						objParentConsign.ReceiverAddress = objChildCon.ReceiverAddress
						objParentConsign.ReceiverManAddress = False
						clsConsignment.PopulateReceiver(objChildCon.ReceiverID, objParentConsign, Nothing, typConnection)
					Next
					objParentConsign.IsSpecialRequirements = clsCommonFunctions.BooleanToYesNo(bSpecialReqs, typConnection)

					objParentConsign.ZeroCostConsignment = YesNoType.Yes
					objParentConsign.PricedOK = YesNoType.Yes

					' The reference is set to the number present after insertion.
					objParentConsign.Consignment_Reference = objParentConsign.Consignment_Number
					objParentConsign.EnteredByID = typConnection.chlHandler.UserID

					objParentConsign.LastUserID = typConnection.chlHandler.UserID

					objParentConsign.DateEntered = Now()
					' Dates are based on the current time: entered now, pickup and consignment
					' date today, delivery tomorrow.
					objParentConsign.DeliveryDate = Now().Date.AddDays(1)
					objParentConsign.PickupDate = Now().Date
					objParentConsign.Consignment_Date = Now().Date

					objParentConsign.PhysicalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Confirmed, ManageParameters.ReturnTypes.NumField1)
					objParentConsign._PhysicalStatusValue = eConsignOperStatus.Confirmed

					' _IsSplit is set only when the first line carries item lines.
					If objParentConsign.ConsignmentLines.Length > 0 Then
						If objParentConsign.ConsignmentLines(0).CNItemLines.Count > 0 Then
							objParentConsign._IsSplit = True
						End If
					End If

					' This second save writes the appended lines, the receiver details, the dates
					' and the Confirmed status.
					CreateConsolidatedConsignments = clsConsignment.UpdateConsignment(objParentConsign, typConnection)
				End If
				' A ParentInfo is produced for both reused and new parents.
				Dim typNewParentInfo As New ParentInfo
				With typNewParentInfo
					.ID = objParentConsign.ID
					.Number = objParentConsign.Consignment_Number
					.Reference = objParentConsign.Consignment_Reference
					' Tracking is read again after the save, so it includes the items just added.
					.dtvTracking = clsConsignmentPlanning.GetConsignmentPlanningForManifest(objParentConsign.ID, "", e_LocationReferenceType.Warehouse_Depot, typConnection)

					' For a reused parent, rows for items that were already tracked are deleted
					' from the view. If items 1 to 3 were tracked before and 4 to 5 were added,
					' only 4 and 5 remain. AcceptChanges makes the deletions final in memory only.
					If dtvConTracking IsNot Nothing Then
						For Each drvItem As DataRowView In dtvConTracking
							.dtvTracking.RowFilter = "CNItemLineID = " & drvItem("CNItemLineID")
							' Row 0 is deleted until the count reaches zero, because each deletion
							' shrinks the filtered view.
							While .dtvTracking.Count > 0
								.dtvTracking.Delete(0)
							End While
						Next
						.dtvTracking.Table.AcceptChanges()
						.dtvTracking.RowFilter = ""
					End If

				End With
				lstNewParents.Add(typNewParentInfo)
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Appends a copy of every child consignment line to typParentCon.ConsignmentLines, numbering
	''' items after the parent's highest ItemNo. It works only by side effect and sets no return
	''' value.
	''' </summary>
	Private Shared Function AddChildLinesToParent(ByVal typConnection As clsConnectionVars, ByVal typParentCon As cls_TMS_Consignment, ByVal typChildCon As cls_TMS_Consignment, ByVal bAppendingToExistingParent As Boolean)
		Try
			' The counter starts at 1 for each child and is used as the reference suffix. For a
			' child with reference ABC, the lines become "ABC - 1", "ABC - 2", and so on.
			Dim iLineCount As Integer = 1
			Dim typTmpCNItmTrack As New cls_TMS_CNItemLine
			' Holds the highest ItemNo already on the parent. If the parent's items reach 7, the
			' child's new items become 8, 9, and so on.
			Dim lLastKnownParentItemNumber As Integer  'This is used when the parent is new and no child item lines are known yet
			' The parent's lines are copied to a list so new lines can be appended; the array is
			' replaced at the end.
			Dim lstConLines As List(Of cls_TMS_ConsignmentLine) = typParentCon.ConsignmentLines.ToList
			For Each typConsignLine As cls_TMS_ConsignmentLine In typParentCon.ConsignmentLines
				For Each typCNItemLine As cls_TMS_CNItemLine In typConsignLine.CNItemLines
					If typCNItemLine.ItemNo > lLastKnownParentItemNumber Then
						lLastKnownParentItemNumber = typCNItemLine.ItemNo
					End If
				Next
			Next
			' The child's item rows from the database; they are read only in append mode.
			Dim dtvChildItems As DataView = clsCNItemLine.GetConsignmentItems(typChildCon.ID, typConnection)
			For Each typConsignLine As cls_TMS_ConsignmentLine In typChildCon.ConsignmentLines
				Dim typConLine As New cls_TMS_ConsignmentLine

				' The line is cloned, so reference, description and IDs are changed on the copy.
				typConLine = typConsignLine.Clone

				typConLine.Reference = GetParentLineReferenceText(typChildCon.Consignment_Reference, typConnection) & iLineCount.ToString
				typConLine.Description = typConLine.Description & "-" & typChildCon.SenderName
				typConLine.ConsignmentChildID = typChildCon.ID
				typConLine.ConsignmentID = typParentCon.ID
				' An ID of zero makes the parent's save insert this line as a new row.
				typConLine.ID = 0

				' In new-parent mode, each item looks for a parent item already linked to it
				' through ChildCNItemLineID. If one is found, its ID, number, barcode and tracking
				' are reused. Otherwise the item gets the next number and a new barcode.
				If Not bAppendingToExistingParent Then
					For Each typCNItmLine As cls_TMS_CNItemLine In typConLine.CNItemLines
						typTmpCNItmTrack = clsCNItemLine.GetTMS_CNItemLine(" WHERE ChildCNItemLineID = " & typCNItmLine.ID, typConnection)
						If typTmpCNItmTrack.ID > 0 Then
							typCNItmLine.ID = typTmpCNItmTrack.ID
							typCNItmLine.ConsignmentLineID = typTmpCNItmTrack.ConsignmentLineID
							typCNItmLine.ItemNo = typTmpCNItmTrack.ItemNo
							typCNItmLine.Barcode = typTmpCNItmTrack.Barcode
							typCNItmLine.PODID = typTmpCNItmTrack.PODID
							typCNItmLine.ChildCNItemLineID = typTmpCNItmTrack.ChildCNItemLineID

							typCNItmLine._TrackingLocationID = typTmpCNItmTrack._TrackingLocationID
							typCNItmLine._TrackingLocationTypeID = typTmpCNItmTrack._TrackingLocationTypeID
						Else
							lLastKnownParentItemNumber += 1
							' An existing link is kept; the child's own ID is used only when the
							' item is not yet linked.
							If typCNItmLine.ChildCNItemLineID = 0 Then
								typCNItmLine.ChildCNItemLineID = typCNItmLine.ID
							End If
							typCNItmLine.ID = 0
							typCNItmLine.ConsignmentLineID = 0
							typCNItmLine.ItemNo = lLastKnownParentItemNumber
							' The barcode is built with ConsignmentLineID already reset to zero.
							typCNItmLine.Barcode = clsConsignmentLabel.GetItemBarcodeUsingMergeFormat(typParentCon, typCNItmLine.ItemNo, typCNItmLine.ConsignmentLineID, typConnection)
							typCNItmLine._TrackingLocationID = typChildCon.DeliveryDepotID
							typCNItmLine._TrackingLocationTypeID = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot, ManageParameters.ReturnTypes.Code)
						End If

					Next
				End If

				' In append mode, the cloned item lines are discarded and rebuilt from this child
				' line's database rows, sorted by ItemNo.
				If bAppendingToExistingParent Then
					dtvChildItems.RowFilter = "ConsignmentLineID = " & typConsignLine.ID
					dtvChildItems.Sort = "ItemNo"
					typConLine.CNItemLines.Clear()
					For Each drvItem As DataRowView In dtvChildItems
						Dim typCNItmLine As New cls_TMS_CNItemLine

						' A parent item already linked to this child row supplies its ItemNo,
						' PODID, barcode and tracking. Its ID is still cleared below, so a new row
						' is written either way.
						typCNItmLine = clsCNItemLine.GetTMS_CNItemLine(" WHERE ChildCNItemLineID = " & drvItem("ID"), typConnection)
						If typCNItmLine.ID = 0 Then
							'This is a new item line on the parent.
							'ItemNo
							lLastKnownParentItemNumber += 1
							typCNItmLine.ItemNo = lLastKnownParentItemNumber
							' PODID comes from the child row only for items that are new to the
							' parent.
							typCNItmLine.PODID = drvItem("PODID")
							'barcode
							typCNItmLine.Barcode = clsConsignmentLabel.GetItemBarcodeUsingMergeFormat(typParentCon, typCNItmLine.ItemNo, typCNItmLine.ConsignmentLineID, typConnection)
							typCNItmLine._TrackingLocationID = typChildCon.DeliveryDepotID
							typCNItmLine._TrackingLocationTypeID = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot, ManageParameters.ReturnTypes.Code)
						End If

						' Both found and new items get their quantities and measures from the
						' child's row and are linked back to it.
						typCNItmLine.ID = 0
						typCNItmLine.ConsignmentLineID = 0
						typCNItmLine.ChildCNItemLineID = drvItem("ID")
						typCNItmLine.Items = drvItem("Items")
						typCNItmLine.Pallets = drvItem("Pallets")
						typCNItmLine.PalletSpaces = drvItem("PalletSpaces")
						typCNItmLine.Weight = drvItem("Weight")
						typCNItmLine.Cubic = drvItem("Cubic")
						typCNItmLine.DGWeightValue = drvItem("DGWeightValue")
						' LastScanDate is copied only when it is not DBNull; the other columns are
						' assigned directly.
						If IsDBNull(drvItem("LastScanDate")) = False Then typCNItmLine.LastScanDate = drvItem("LastScanDate")
						typCNItmLine.CustomerOrderLineID = drvItem("CustomerOrderLineID")
						typCNItmLine.StockOrderLineID = drvItem("StockOrderLineID")
						typConLine.CNItemLines.Add(typCNItmLine)
					Next

				End If

				' Line numbers continue after the parent's existing lines. A parent with 4 lines
				' gets child lines numbered 5, 6, and so on.
				typConLine.LineNumber = lstConLines.Count + 1
				lstConLines.Add(typConLine)
				iLineCount += 1
			Next
			' The parent's array is replaced, so callers holding the old array do not see the new
			' lines.
			typParentCon.ConsignmentLines = lstConLines.ToArray

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function


	''' <summary>
	''' Builds the "&lt;child reference&gt; - " prefix that both AddChildLinesToParent and
	''' ReconcileChildChangesInParent put in front of parent line references.
	''' </summary>
	Private Shared Function GetParentLineReferenceText(ByVal sChildReference As String, ByVal typConnection As clsConnectionVars) As String
		Try
			GetParentLineReferenceText = sChildReference & " - "
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Helper to set the defaults as per "full" default process.
	''' </summary>
	''' <param name="typConsignment"></param>
	''' <param name="typConnection"></param>
	Private Shared Sub SetNewConsignDefaults(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars)
		' Fills a new consignment from the CONSIGNMENT defaults group. Val turns a blank default
		' into 0.
		Try
			Dim typdefs As New clsDefaultValueVar(typConnection, "CONSIGNMENT")
			With typConsignment
				.TransportModeID = Val(typdefs.GetValue("TRANSPORT_MODE", clsDefaultValueVar.EnumReturnValue.DefaultValue))

				.SenderAddress.CountryID = Val(typdefs.GetValue("SENDER_COUNTRY", clsDefaultValueVar.EnumReturnValue.DefaultValue))
				.ReceiverAddress.CountryID = Val(typdefs.GetValue("RECEIVER_COUNTRY", clsDefaultValueVar.EnumReturnValue.DefaultValue))

				.FreightTypeID = Val(typdefs.GetValue("FREIGHT_TYPE", clsDefaultValueVar.EnumReturnValue.DefaultValue))


				' The AUTO_PICKUP default is compared with the ID of the TRUEFALSE parameter whose
				' code is 1. A match sets AutoPickup to 1; otherwise AutoPickup is left as it is.
				If CLng(Val(typdefs.GetValue("AUTO_PICKUP", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsParamVar.GetValue(typConnection, "TRUEFALSE", ManageParameters.ReturnTypes.Code, 1, ManageParameters.ReturnTypes.ID) Then
					.AutoPickup = 1
				End If


			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Looks for an open consolidated parent for one receiver and returns its ID and number through
	''' the ByRef arguments. The rule flags can be combined, each adding its own condition to the
	''' query.
	''' </summary>
	Public Shared Function DoesOpenConsolidatedConsignmentExist(ByVal typConnection As clsConnectionVars, ByVal lReceiverID As Long, ByVal eUsingRules As enumMergeOntoParentRules, ByRef lParentConsignmentID As Long, ByRef sParentConNote As String, Optional ByVal lManifestID As Long = 0) As Boolean
		DoesOpenConsolidatedConsignmentExist = False
		Try
			Dim sSQL As String = ""

			' The outputs are reset first, so a caller sees 0 and an empty string when there is no
			' match or an error.
			lParentConsignmentID = 0
			sParentConNote = ""
			sSQL = "SELECT ID "
			sSQL &= " ,[Consignment_Number] "
			sSQL &= " ,[Consignment_Reference] "
			sSQL &= " FROM TMS_Consignment "
			sSQL &= " WHERE IsConsolidatedParent = " & YesNoType.Yes
			' Open means financially Entered, Priced, Invoiced or Ready, and physically Delivered,
			' Entered or Confirmed. Each status is a parameter-table ID looked up through
			' NumField1.
			sSQL &= " AND FinancialStatusID IN (" & clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Entered, ManageParameters.ReturnTypes.NumField1)
			sSQL &= "," & clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Priced, ManageParameters.ReturnTypes.NumField1)
			sSQL &= "," & clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Invoiced, ManageParameters.ReturnTypes.NumField1)
			sSQL &= "," & clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Ready, ManageParameters.ReturnTypes.NumField1)
			sSQL &= ") "
			sSQL &= " AND PhysicalStatusID IN (" & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Delivered, ManageParameters.ReturnTypes.NumField1)
			sSQL &= "," & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Entered, ManageParameters.ReturnTypes.NumField1)
			sSQL &= "," & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Confirmed, ManageParameters.ReturnTypes.NumField1)
			sSQL &= ") "
			sSQL &= " AND ReceiverID = " & lReceiverID
			' DATEDIFF in days equal to zero means the parent was entered on the same calendar day
			' by the database server's clock.
			If eUsingRules.HasFlag(enumMergeOntoParentRules.OnlyWhenCreatedToday) Then
				sSQL &= " AND DATEDIFF(d,DateEntered,GETDATE())=0 "
			End If
			' The parent must have at least one line on manifest lManifestID.
			If eUsingRules.HasFlag(enumMergeOntoParentRules.OnlyIfOnTheSameManifest) Then
				sSQL &= " AND EXISTS(SELECT TOP 1 ID FROM TMS_ManifestLine TML WHERE TML.ConsignmentID = TMS_Consignment.ID AND TML.ManifestID = " & lManifestID & ") "
			End If

			Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			' DatasetIsEmpty has three outcomes: True for no rows, Error for a failed query, and
			' otherwise rows were returned.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
				Case TrueFalseErrorType.True
					Return False
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
			End Select
			' The first row is used. No ORDER BY is given, so when several parents match, which
			' one is returned depends on the database.
			DoesOpenConsolidatedConsignmentExist = True
			lParentConsignmentID = dts.Tables(0).Rows(0)("ID")
			sParentConNote = dts.Tables(0).Rows(0)("Consignment_Number")

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function


	''' <summary>
	''' The values are powers of two so rules can be combined with Or. Unknown, with value 0, adds
	''' no condition.
	''' </summary>
	<Flags>
	Public Enum enumMergeOntoParentRules
		Unknown = 0
		OnlyWhenCreatedToday = 1
		OnlyIfOnTheSameManifest = 2
	End Enum

	''' <summary>
	''' Per-receiver accumulator filled by the collect functions. Both lists are created with the
	''' instance, so Add works at once. ManifestRows is filled only by CollectReadyManifestItems.
	''' </summary>
	Public Class ReceiverInfo
		Public ChildIDs As New List(Of Long)
		Public ReceiverID As Long
		Public ReceiverName As String
		Public ConsolidatedParentID As Long
		Public ConsolidatedParentConNote As String
		Public NumberOfChildrenReadyToAdd As Long
		Public ManifestRows As New List(Of DataRowView)
	End Class


	''' <summary>
	''' Describes one parent created or updated by CreateConsolidatedConsignments. For a reused
	''' parent, dtvTracking holds only the tracking rows of items added in that run.
	''' </summary>
	Public Class ParentInfo
		Public ID As Long
		Public Number As String
		Public Reference As String
		Public dtvTracking As DataView
	End Class


	''' <summary>
	''' Copies a child consignment's current lines onto its parent. Parent lines are paired with
	''' child lines by position; extra child lines are appended and surplus parent lines are
	''' deleted, then the parent is saved. It returns True without any work when the consignment is
	''' not a linked child or is being built as one.
	''' </summary>
	Public Shared Function ReconcileChildChangesInParent(ByVal typChildCon As cls_TMS_Consignment, ByVal bInTransaction As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
		With typChildCon
			ReconcileChildChangesInParent = False
			Try

				' Or evaluates every condition, and any one true means there is nothing to
				' reconcile.
				If .IsConsolidatedChild = YesNoType.No Or .ConsolidatedParentID = 0 Or ._ConstructingConsolidatedConsignment Then
					Return True
				End If

				Dim lRecordLockTypeID As Long = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.Consignment, ManageParameters.ReturnTypes.Code)
				Dim sLocked As String = ""
				Dim objParentCon As cls_TMS_Consignment
				Dim iConLineCount As Integer = -1
				Dim iConItemNo As Integer = 0
				Dim lstConLines As List(Of cls_TMS_ConsignmentLine)

				Dim objLastConLine As New cls_TMS_ConsignmentLine
				Dim lstExtraChildConLines As New List(Of cls_TMS_ConsignmentLine)
				Dim lstExtraItemLines As New List(Of cls_TMS_CNItemLine)

				objParentCon = clsConsignment.GetConsignment(.ConsolidatedParentID, typConnection)
				objParentCon.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(objParentCon.ID, typConnection)
				' Lock check on the parent consignment. A result of True or -1 stops with a
				' message naming the parent and the sLocked text.
				Dim bLockedOK As DBConnector.TrueFalseErrorType = clsRecordLock.CheckLock(lRecordLockTypeID, .ConsolidatedParentID, True, typConnection, sLocked)
				If bLockedOK = -1 OrElse bLockedOK = TrueFalseErrorType.True Then
					typConnection.chlHandler.MLMsg_Handler("clsConsolidatedConsignmentFunction_4", MsgBoxStyle.Exclamation, {objParentCon.Consignment_Number, sLocked})
					Return False
				End If
				' A child whose receiver no longer matches the parent is refused, not moved.
				If objParentCon.ReceiverID <> .ReceiverID Then
					typConnection.chlHandler.MLMsg_Handler("clsConsolidatedConsignmentFunction_5", MsgBoxStyle.Exclamation, {objParentCon.Consignment_Number})
					Return False
				End If

				lstConLines = objParentCon.ConsignmentLines.ToList
				' These are the parent lines copied from this child, kept in the parent's order.
				Dim lstChildLines As List(Of cls_TMS_ConsignmentLine) = lstConLines.Where(Function(x) x.ConsignmentChildID = typChildCon.ID).ToList  'get just the items the correspond with the child con

				' A child with no lines on its parent cannot be reconciled, and the user is told.
				If lstChildLines Is Nothing OrElse lstChildLines.Count = 0 Then
					typConnection.chlHandler.MLMsg_Handler("clsConsolidatedConsignmentFunction_6", MsgBoxStyle.Exclamation, {objParentCon.Consignment_Number})
					Return False
				End If


				' The highest ItemNo on the parent; new items are numbered after it.
				For Each typConsignLine As cls_TMS_ConsignmentLine In objParentCon.ConsignmentLines
					For Each typCNItemLine As cls_TMS_CNItemLine In typConsignLine.CNItemLines
						If typCNItemLine.ItemNo > iConItemNo Then
							iConItemNo = typCNItemLine.ItemNo
						End If
					Next
				Next

				' Pairing is by position: the nth parent line for this child takes the nth child
				' line. The counter starts at -1 so the first pairing uses index 0.
				For Each line As cls_TMS_ConsignmentLine In lstChildLines
					iConLineCount += 1

					' Parent lines beyond the child's line count are not updated here; they are
					' removed further down.
					If iConLineCount < .ConsignmentLines.Length Then
						objLastConLine = .ConsignmentLines(iConLineCount)
						With line
							' Unlike AddChildLinesToParent, which uses a running count, the
							' reference suffix here is the child line's own LineNumber.
							.Reference = GetParentLineReferenceText(typChildCon.Consignment_Reference, typConnection) & objLastConLine.LineNumber.ToString
							.ProductID = objLastConLine.ProductID
							.Description = objLastConLine.Description & "-" & typChildCon.SenderName
							.CommodityID = objLastConLine.CommodityID
							.Items = objLastConLine.Items
							.Pallets = objLastConLine.Pallets
							.PalletSpaces = objLastConLine.PalletSpaces
							.Weight = objLastConLine.Weight
							.Width = objLastConLine.Width
							.Length = objLastConLine.Length
							.Height = objLastConLine.Height
							.Cubic = objLastConLine.Cubic
							.Density = objLastConLine.Density
							.Comment = objLastConLine.Comment
							.DGWeightValue = objLastConLine.DGWeightValue
							.DGWeightType = objLastConLine.DGWeightType
							.DGClassID = objLastConLine.DGClassID
							.DGSubClassID = objLastConLine.DGSubClassID
							.DGUNIDNumber = objLastConLine.DGUNIDNumber
							.DGShippingDesc = objLastConLine.DGShippingDesc
							.DGPackGroupID = objLastConLine.DGPackGroupID
							.DGPackTypeDesc = objLastConLine.DGPackTypeDesc
							.DGNumberOfPacks = objLastConLine.DGNumberOfPacks
							.DGQty = objLastConLine.DGQty
							.DG_UOMID = objLastConLine.DG_UOMID
							.FreightTypeID = objLastConLine.FreightTypeID
							.DGFreightFlag = objLastConLine.DGFreightFlag
							.ProdAltUOMID = objLastConLine.ProdAltUOMID
							.UnitQty = objLastConLine.UnitQty
							.PackageTypeID = objLastConLine.PackageTypeID

							'Check the number of items and if they have changed remove or add lines as needed.
							If .CNItemLines.Count <> objLastConLine.CNItemLines.Count Then
								If .CNItemLines.Count > objLastConLine.CNItemLines.Count Then
									' The start index works out to the child line's item count, so
									' only the surplus tail is removed.
									For intCNItemCount As Integer = .CNItemLines.Count - (.CNItemLines.Count - objLastConLine.CNItemLines.Count) To .CNItemLines.Count - 1
										objParentCon.DeletedItemLines.Add(.CNItemLines.Item(intCNItemCount).ID)
										lstExtraItemLines.Add(.CNItemLines.Item(intCNItemCount))
									Next
									For Each item In lstExtraItemLines
										.CNItemLines.Remove(item)
									Next
								Else
									Dim typNewItemLine As cls_TMS_CNItemLine
									For intCNItemCount As Integer = objLastConLine.CNItemLines.Count - (objLastConLine.CNItemLines.Count - .CNItemLines.Count) To objLastConLine.CNItemLines.Count - 1
										iConItemNo += 1
										typNewItemLine = objLastConLine.CNItemLines.Item(intCNItemCount).Clone
										' The new parent item is linked to the child item it was
										' cloned from, then given ID zero so it is inserted.
										typNewItemLine.ChildCNItemLineID = typNewItemLine.ID
										typNewItemLine.ID = 0
										typNewItemLine.ConsignmentLineID = 0
										typNewItemLine.ItemNo = iConItemNo
										typNewItemLine.Barcode = clsConsignmentLabel.GetItemBarcodeUsingMergeFormat(objParentCon, typNewItemLine.ItemNo, typNewItemLine.ConsignmentLineID, typConnection)
										typNewItemLine._TrackingLocationID = typChildCon.DeliveryDepotID
										typNewItemLine._TrackingLocationTypeID = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot, ManageParameters.ReturnTypes.Code)
										.CNItemLines.Add(typNewItemLine)
									Next
								End If
							End If
						End With
					End If
				Next

				' The child has more lines than the parent holds for it. If the parent holds 2
				' lines for this child and the child now has 3, the counter is 1 and only index 2
				' is appended.
				If iConLineCount < typChildCon.ConsignmentLines.Length - 1 Then
					For intCount As Integer = iConLineCount + 1 To typChildCon.ConsignmentLines.Length - 1
						objLastConLine = typChildCon.ConsignmentLines(intCount).Clone

						objLastConLine.Reference = GetParentLineReferenceText(typChildCon.Consignment_Reference, typConnection) & objLastConLine.LineNumber.ToString
						objLastConLine.Description = objLastConLine.Description & "-" & typChildCon.SenderName
						objLastConLine.ConsignmentChildID = typChildCon.ID
						objLastConLine.ConsignmentID = objParentCon.ID
						objLastConLine.ID = 0 'Force to create a new line on save of parent.

						For Each item In objLastConLine.CNItemLines
							item.ChildCNItemLineID = item.ID
							item.ID = 0
							item.ConsignmentLineID = 0
							' Each item takes the next number after the highest, and the counter
							' advances with it.
							item.ItemNo = iConItemNo + 1
							item.Barcode = clsConsignmentLabel.GetItemBarcodeUsingMergeFormat(objParentCon, item.ItemNo, item.ConsignmentLineID, typConnection)
							item._TrackingLocationID = typChildCon.DeliveryDepotID
							item._TrackingLocationTypeID = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot, ManageParameters.ReturnTypes.Code)
							iConItemNo += 1
						Next

						' Appended lines are numbered after all of the parent's lines, not only
						' this child's.
						objLastConLine.LineNumber = lstConLines.Count + 1
						lstConLines.Add(objLastConLine)
						iConLineCount += 1
					Next
				End If

				'If a con line has been deleted on the child, find it on the parent and remove it
				'find lines on the parent not on the child, keep in mind the child has just been reset to the parents info above so just need to check the IDs.
				If typChildCon.ConsignmentLines.Length < lstChildLines.Count Then
					' The array is sized to the number of lines removed: 3 - 2 - 1 = 0 gives one
					' slot.
					ReDim Preserve objParentCon.DeletedLines(lstChildLines.Count - typChildCon.ConsignmentLines.Length - 1)
					For intCount As Integer = typChildCon.ConsignmentLines.Length To lstChildLines.Count - 1

						objParentCon.DeletedLines(intCount - typChildCon.ConsignmentLines.Length) = lstChildLines.Item(intCount).ID
						lstExtraChildConLines.Add(lstChildLines.Item(intCount))
					Next
					For Each conline In lstExtraChildConLines
						lstConLines.Remove(conline)
					Next
				End If
				' The rebuilt list becomes the parent's lines, including any new and any removed
				' lines.
				objParentCon.ConsignmentLines = lstConLines.ToArray

				' bInTransaction is passed on so the save can take part in the caller's
				' transaction.
				ReconcileChildChangesInParent = clsConsignment.UpdateConsignment(objParentCon, typConnection, bInTransaction)

			Catch ex As Exception
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End Try
		End With
	End Function

End Class
