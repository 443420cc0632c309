' Builds and fills cls_TMS_Consignment objects for the TMS side of consignments.
' Populate_TMS_Consignment maps one DataSet row onto a new object; the shared routines after it
' fill derived fields from lookups: transport mode settings, subcontractor zone and cost method,
' charge zone, and sender details. Every routine catches its own exceptions and passes them to
' typConnection.chlHandler.Err_Handler instead of rethrowing, so a caller can get back a partly
' filled object. Call order matters: PopulateSender reads Customer and ReceiverID and can change
' SenderAreaID and ReceiverAreaID, which SetChargeZone then uses to pick a zone.
Imports System.Math
Imports System.Data.DataTableExtensions
Imports System.Data.SqlClient
Imports ICS_Security
Imports DBConnector
Imports ICS_Enums
Imports CentralHandlerLibrary
Imports DBStructure.clsConsignment
Imports ClientSpecificInterface.icsClientSpecificInterface
Imports DevExpress.Export.Xl
Imports SystemPublicInterface.SystemPublicInterface

Partial Public Class clsConsignment
	Implements AdvancedTextBox.iGetDetails

#Region "TMS Functions"
	''' <summary>
	''' Reads row iRow of the first table only. Columns wrapped in IsDBNull checks keep the
	''' property's default when null. Columns read with ToString become an empty string on DBNull.
	''' Every other column is assigned as is, so a DBNull or a missing column raises an exception.
	''' That exception ends the mapping at that point and leaves the later properties unset.
	''' </summary>
	Public Shared Function Populate_TMS_Consignment(dstDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_TMS_Consignment
		Dim typConsignment As New cls_TMS_Consignment
		Try
			Dim drdConsignment As DataRow

			' With the default iRow of 0 this is the first row. An empty table or an iRow past the
			' end throws here, before any property is set. The exception is caught, and the caller
			' still gets the new, unfilled object.
			drdConsignment = dstDataset.Tables(0).Rows(iRow)

			With typConsignment
				.ID = drdConsignment("ID")
				.Consignment_Number = drdConsignment("Consignment_Number").ToString
				.Consignment_Reference = drdConsignment("Consignment_Reference").ToString
				' The date and time columns are optional. A null value skips the assignment
				' instead of failing, so the property keeps whatever value a new
				' cls_TMS_Consignment starts with.
				If Not IsDBNull(drdConsignment("Consignment_Date")) Then
					.Consignment_Date = drdConsignment("Consignment_Date")
				End If
				.DebtorID = drdConsignment("DebtorID")
				.CustomerReference = drdConsignment("CustomerReference").ToString
				.SenderID = drdConsignment("SenderID")
				.SenderAddressID = drdConsignment("SenderAddressID")
				.SenderManAddress = drdConsignment("SenderManAddress")
				.SenderName = drdConsignment("SenderName").ToString
				.SenderContactName = drdConsignment("SenderContactName").ToString
				.SenderTelephoneNo = drdConsignment("SenderTelephoneNo").ToString
				.SenderAreaID = drdConsignment("SenderAreaID")
				.PickupFlag = drdConsignment("PickupFlag")
				If Not IsDBNull(drdConsignment("PickupDate")) Then
					.PickupDate = drdConsignment("PickupDate")
				End If
				If Not IsDBNull(drdConsignment("PickupTimeFrom")) Then
					.PickupTimeFrom = drdConsignment("PickupTimeFrom")
				End If
				If Not IsDBNull(drdConsignment("PickupTimeTo")) Then
					.PickupTimeTo = drdConsignment("PickupTimeTo")
				End If
				.ReceiverID = drdConsignment("ReceiverID")
				.ReceiverAddressID = drdConsignment("ReceiverAddressID")
				.ReceiverManAddress = drdConsignment("ReceiverManAddress")
				.ReceiverName = drdConsignment("ReceiverName").ToString
				.ReceiverContactName = drdConsignment("ReceiverContactName").ToString
				.ReceiverTelephoneNo = drdConsignment("ReceiverTelephoneNo").ToString
				.ReceiverAreaID = drdConsignment("ReceiverAreaID")
				.DeliveryFlag = drdConsignment("DeliveryFlag")
				If Not IsDBNull(drdConsignment("DeliveryDate")) Then
					.DeliveryDate = drdConsignment("DeliveryDate")
				End If
				If Not IsDBNull(drdConsignment("DeliveryTimeFrom")) Then
					.DeliveryTimeFrom = drdConsignment("DeliveryTimeFrom")
				End If
				If Not IsDBNull(drdConsignment("DeliveryTimeTo")) Then
					.DeliveryTimeTo = drdConsignment("DeliveryTimeTo")
				End If
				If Not IsDBNull(drdConsignment("ActualDeliveryDate")) Then
					.ActualDeliveryDate = drdConsignment("ActualDeliveryDate")
				End If
				If Not IsDBNull(drdConsignment("ActualDeliveryTime")) Then
					.ActualDeliveryTime = drdConsignment("ActualDeliveryTime")
				End If
				.FinancialStatusID = drdConsignment("FinancialStatusID")
				.PhysicalStatusID = drdConsignment("PhysicalStatusID")
				.Instructions = drdConsignment("Instructions").ToString
				.FreightTypeID = drdConsignment("FreightTypeID")
				.SalesmanID = drdConsignment("SalesmanID")
				.PrintedFlag = drdConsignment("PrintedFlag")
				.PODRequiredFlag = drdConsignment("PODRequiredFlag")
				.TransportModeID = drdConsignment("TransportModeID")
				.ChargeZoneID = drdConsignment("ChargeZoneID")
				.EnteredByID = drdConsignment("EnteredByID")
				.SubTotal = drdConsignment("SubTotal")
				.OrgSubTotal = drdConsignment("OrgSubTotal")
				.OverrideSubTotal = drdConsignment("OverrideSubTotal")
				.ExtraCharges = drdConsignment("ExtraCharges")
				.Tax = drdConsignment("Tax")
				.Total = drdConsignment("Total")
				.Note = drdConsignment("Note").ToString
				.Forwarding_PreforwarderID = drdConsignment("Forwarding_PreforwarderID")
				.Forwarding_OnforwarderID = drdConsignment("Forwarding_OnforwarderID")
				.Forwarding_PreforwardingReference = drdConsignment("Forwarding_PreforwardingReference").ToString
				.Forwarding_OnforwardingReference = drdConsignment("Forwarding_OnforwardingReference").ToString
				.PricingDetail = drdConsignment("PricingDetail").ToString
				.InsurerOfGoods = drdConsignment("InsurerOfGoods").ToString
				.InsuredValue = drdConsignment("InsuredValue")
				If Not IsDBNull(drdConsignment("LastUpdated")) Then
					.LastUpdated = drdConsignment("LastUpdated")
				End If
				.LastUserID = drdConsignment("LastUserID")
				.DGClassID = drdConsignment("DGClassID")
				.DGSubClassID = drdConsignment("DGSubClassID")
				.DGUNIDNumber = drdConsignment("DGUNIDNumber").ToString
				.DGShippingDesc = drdConsignment("DGShippingDesc").ToString
				' The column name's casing differs from the property name. DataRow lookup by name
				' falls back to a case-insensitive match, so the column is still found.
				.DGPackGroupID = drdConsignment("DGPAckGroupID")
				If Not IsDBNull(drdConsignment("DateEntered")) Then
					.DateEntered = drdConsignment("DateEntered")
				End If
				.AutoPickup = drdConsignment("AutoPickup")
				.AutoDelivery = drdConsignment("AutoDelivery")
				.CubicWeight = drdConsignment("CubicWeight")
				.ChargeWeight = drdConsignment("ChargeWeight")
				.CubicOnForwardWeight = drdConsignment("CubicOnForwardWeight")
				.ChargeOnForwardWeight = drdConsignment("ChargeOnForwardWeight")
				.CustomerManAddress = drdConsignment("CustomerManAddress")
				.CustomerAddress = drdConsignment("CustomerAddress")
				.CustomerContactName = drdConsignment("CustomerContactName")
				.CustomerName = drdConsignment("CustomerName")
				.InvoiceID = drdConsignment("InvoiceID")
				.CNQuoteID = drdConsignment("CNQuoteID")
				.CustomerOrderID = drdConsignment("CustomerOrderID")
				.ConsignImported = drdConsignment("ConsignImported")
				.WebUserID = drdConsignment("WebUserID")

				If Not IsDBNull(drdConsignment("PrintDate")) Then
					.PrintDate = drdConsignment("PrintDate")
				End If
				.PrintCount = drdConsignment("PrintCount")
				' These two description values are appended to the builders on the new object
				' rather than assigned. The result is therefore whatever the builder already held,
				' followed by the stored text.
				.ExtraChargeCalcDescription.Append(drdConsignment("ExtraChargeCalcDescription").ToString)
				' Val on the ToString text lets these columns be null or blank without raising an
				' exception. DBNull gives "" and Val("") is 0, while a stored "1" gives 1. This
				' differs from the direct assignments elsewhere in the method, which throw on
				' DBNull.
				.ExtraChargesPricedOK = Val(drdConsignment("ExtraChargesPricedOK").ToString)
				.ConsignmentCalcDescription.Append(drdConsignment("ConsignmentCalcDescription").ToString)
				.PricedOK = Val(drdConsignment("PricedOK").ToString)
				.BookInFlag = Val(drdConsignment("BookInFlag").ToString)
				.ZeroCostConsignment = Val(drdConsignment("ZeroCostConsignment").ToString)
				.IsConsolidatedChild = Val(drdConsignment("IsConsolidatedChild").ToString)
				.IsConsolidatedParent = Val(drdConsignment("IsConsolidatedParent").ToString)
				.ConsolidatedParentID = Val(drdConsignment("ConsolidatedParentID").ToString)
				.CategoryID = drdConsignment("CategoryID")
				.IsDamaged = drdConsignment("IsDamaged")
				.IsShort = drdConsignment("IsShort")
				.IsLate = drdConsignment("IsLate")
				.ReturnRequestID = drdConsignment("ReturnRequestID")
				.SubcontractorID = drdConsignment("SubcontractorID")

				'Used for tracking changes to Transportmode
				._OrigAutoPickup = drdConsignment("AutoPickup")
				._OrigAutoDelivery = drdConsignment("AutoDelivery")

				'old values variables
				._OrigPhysicalStatusID = .PhysicalStatusID
				._OrigFreightTypeID = .FreightTypeID

				' These underscore members are filled straight from the row like the public
				' properties. A DBNull in ContainerID or SealNo therefore raises an exception just
				' as the other direct assignments do.
				._ContainerID = drdConsignment("ContainerID")
				._SealNo = drdConsignment("SealNo")
				.IsSpecialRequirements = drdConsignment("IsSpecialRequirements")
				.PickupDepotID = drdConsignment("PickupDepotID")
				.DeliveryDepotID = drdConsignment("DeliveryDepotID")
				.Job_Reference = drdConsignment("Job_Reference").ToString
				.StockOrderID = drdConsignment("StockOrderID")
				.ChargeTypeID = drdConsignment("ChargeTypeID")
				.EDIResponseRequired = drdConsignment("EDIResponseRequired")
				.TransitDays = drdConsignment("TransitDays")
				.LabelPrintCount = drdConsignment("LabelPrintCount")
				.IsOversizeLoad = drdConsignment("IsOversizeLoad")
				.AssignedToID = drdConsignment("AssignedToID")
				If Not IsDBNull(drdConsignment("DestinationDeliveredDate")) Then
					.DestinationDeliveredDate = drdConsignment("DestinationDeliveredDate")
				End If
				.IsHandUnload = drdConsignment("IsHandUnload")
				.IsTailLift = drdConsignment("IsTailLift")
				.IsPhoneCall = drdConsignment("IsPhoneCall")
				.IsChepTransfer = drdConsignment("IsChepTransfer")
				.IsTimeslot = drdConsignment("IsTimeslot")
				.IsPickupBooking = drdConsignment("IsPickupBooking")
				.LoadInterfaced = drdConsignment("LoadInterfaced")
				If Not IsDBNull(drdConsignment("LoadInterfacedDate")) Then
					.LoadInterfacedDate = drdConsignment("LoadInterfacedDate")
				End If
				.PickupAttempts = drdConsignment("PickupAttempts")
				.PalletPickUpForConsignmentID = drdConsignment("PalletPickUpForConsignmentID")
				.PODID = drdConsignment("PODID")

				.RequiresPreDelivery = drdConsignment("RequiresPreDelivery")
				.PreDeliveryCompleted = drdConsignment("PreDeliveryCompleted")
				If Not IsDBNull(drdConsignment("PreDeliveryBookinDate")) Then
					.PreDeliveryBookinDate = drdConsignment("PreDeliveryBookinDate")
				End If
				.PreDeliveryRejected = drdConsignment("PreDeliveryRejected")
				.DirectDeliveryFlag = drdConsignment("DirectDeliveryFlag")
				.TotalCost = drdConsignment("TotalCost")
				If Not IsDBNull(drdConsignment("PickupArrivedDate")) Then
					.PickupArrivedDate = drdConsignment("PickupArrivedDate")
				End If
				.PickupArrivedUserID = drdConsignment("PickupArrivedUserID")
				.ConsignmentPickupOptionID = drdConsignment("ConsignmentPickupOptionID")
				If Not IsDBNull(drdConsignment("ActualPickupDate")) Then
					.ActualPickupDate = drdConsignment("ActualPickupDate")
				End If
				If Not IsDBNull(drdConsignment("TotalWeight")) Then
					.TotalWeight = drdConsignment("TotalWeight")
				End If
				If Not IsDBNull(drdConsignment("TotalItems")) Then
					.TotalItems = drdConsignment("TotalItems")
				End If
				If Not IsDBNull(drdConsignment("TotalCostWeight")) Then
					.TotalCostWeight = drdConsignment("TotalCostWeight")
				End If
				.ContainerPickupSenderID = drdConsignment("ContainerPickupSenderID")
				.ContainerPickupDirectFlag = drdConsignment("ContainerPickupDirectFlag")
				.ContainerDropOffReceiverID = drdConsignment("ContainerDropOffReceiverID")
				.ContainerDropOffDirectFlag = drdConsignment("ContainerDropOffDirectFlag")
				.SenderResidentialFlag = drdConsignment("SenderResidentialFlag")
				.ReceiverResidentialFlag = drdConsignment("ReceiverResidentialFlag")
			End With
		Catch ex As Exception
			' The error is reported under this method's name with a critical style and then
			' swallowed. Execution falls through to the Return with whatever was filled before the
			' failing column.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typConsignment
	End Function


	''' <summary>
	''' Sets TransportModeID and refreshes the cached transport-mode settings to match. Any positive
	''' ID loads the TRANSPORT_MODE parameter record. Zero or a negative ID resets the settings to
	''' false, an empty code and extra charge 0. For example, passing 0 leaves _TransportModeCode as
	''' "".
	''' </summary>
	Public Shared Sub PopulateTransportMode(ByRef typConsignment As cls_TMS_Consignment, lTransportModeID As Long, typConnection As clsConnectionVars)
		Try
			With typConsignment
				.TransportModeID = lTransportModeID
				If .TransportModeID > 0 Then
					Dim TransportMode As ManageParameters.cls_Param = clsParamVar.GetClass(typConnection, "TRANSPORT_MODE", .TransportModeID, False)
					' Only a FlagField1 of exactly 1 turns on ignoring lines for pricing; 0, 2 or
					' any other value gives False. NumField1 of the same parameter record supplies
					' the extra charge ID on the next lines.
					._TransportMode_IgnoreLinesForPricing = IIf(TransportMode.FlagField1 = 1, True, False)
					._TransportModeCode = TransportMode.Code
					._TransportMode_ExtraChargeID = TransportMode.NumField1
				Else
					._TransportMode_IgnoreLinesForPricing = False
					._TransportModeCode = ""
					._TransportMode_ExtraChargeID = 0
				End If
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Sets SubcontractorID, then resolves the zone from the subcontractor and the given address
	''' ID. _SubcontractorZoneID takes the ID of whatever GetSubcontractorZone returns. It is set to
	''' 0 when the subcontractor ID is not positive.
	''' </summary>
	Public Shared Sub PopulateSubcontractorZone(ByRef typConsignment As cls_TMS_Consignment, lSubcontractorID As Long, lAddressID As Long, typConnection As clsConnectionVars)
		Try
			With typConsignment
				.SubcontractorID = lSubcontractorID
				If .SubcontractorID > 0 Then
					Dim typSubcontractorZone As cls_TMS_SubcontractorZone
					typSubcontractorZone = clsTMS_SubcontractorZone.GetSubcontractorZone(lSubcontractorID, lAddressID, typConnection)
					._SubcontractorZoneID = typSubcontractorZone.ID
				Else
					._SubcontractorZoneID = 0
				End If
			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Sets SubcontractorID and copies that subcontractor's CostCalculationMethodPID onto the
	''' consignment. It falls back to 0 when no positive subcontractor ID is given, mirroring
	''' PopulateSubcontractorZone.
	''' </summary>
	Public Shared Sub PopulateSubcontractorCalcMethod(ByRef typConsignment As cls_TMS_Consignment, lSubcontractorID As Long, typConnection As clsConnectionVars)
		Try
			With typConsignment
				.SubcontractorID = lSubcontractorID
				If .SubcontractorID > 0 Then
					Dim typSubcontractor As cls_TMS_Subcontractor
					typSubcontractor = clsSubcontractor.GetSubcontractor(lSubcontractorID, typConnection)
					._CostCalculationMethodPID = typSubcontractor.CostCalculationMethodPID
				Else
					._CostCalculationMethodPID = 0
				End If
			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Picks the charge zone in up to three steps, and each later step runs only while the zone ID
	''' is still 0. The first step uses the depot pair, the second a debtor-specific area-to-area
	''' record, and the third a plain area-pair zone. The result is written to ChargeZoneID and
	''' _ChargeZoneCode and also returned. If no step finds a zone, those fields take the ID and
	''' Code of the freshly created cls_ChargeZone.
	''' </summary>
	Public Shared Function SetChargeZone(typConsignment As cls_TMS_Consignment, typConnection As clsConnectionVars) As cls_ChargeZone
		Dim typChargeZone As New cls_ChargeZone
		Try
			Dim typAreaToArea As New cls_AreaToArea
			With typConsignment
				'Get a charge zone based on pickup and delivery depots (if any)
				If .PickupDepotID > 0 And .DeliveryDepotID > 0 Then
					typChargeZone = clsChargeZone.GetChargeZoneByDepot(.PickupDepotID, .DeliveryDepotID, typConnection)
				End If
				'Get a charge zone based on pickup and delivery area to area records
				If typChargeZone.ID = 0 Then
					If .SenderAreaID > 0 And .ReceiverAreaID > 0 Then
						' The area-to-area record depends on the debtor as well as the two areas,
						' and it only points at a charge zone ID. That zone is then loaded
						' separately. If no record exists, or its zone does not load, the ID stays
						' 0 and the debtor-independent lookup below gets its turn.
						typAreaToArea = clsAreaToArea.GetAreaToArea(.SenderAreaID, .ReceiverAreaID, .DebtorID, typConnection)
						If typAreaToArea.ID > 0 Then
							typChargeZone = clsChargeZone.GetChargeZone(typAreaToArea.ChargeZoneID, typConnection)
						End If
					End If
				End If
				'Get a charge zone based on pickup and delivery area to area charge zones (if any)
				If typChargeZone.ID = 0 Then
					If .SenderAreaID > 0 And .ReceiverAreaID > 0 Then
						' This is the fallback that ignores the debtor. For example, sender area 3
						' and receiver area 8 with no debtor record still reach the zone defined
						' for the 3-to-8 area pair here.
						typChargeZone = clsChargeZone.GetChargeZoneByArea(.SenderAreaID, .ReceiverAreaID, typConnection)
					End If
				End If
			End With
			' This runs after all lookups, whether or not any of them succeeded, so ChargeZoneID
			' is overwritten on every call, not only when a zone is found.
			With typConsignment
				.ChargeZoneID = typChargeZone.ID
				._ChargeZoneCode = typChargeZone.Code
			End With
		Catch ex As Exception
			' If a lookup throws, the assignments to the consignment are skipped. The function
			' still returns whatever zone had been found before the failure.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typChargeZone	  'Need to return typChargeZone
	End Function

	''' <summary>
	''' Loads the sender record and copies its ID, name, contact, address and area onto the
	''' consignment. It then resolves a missing area from the postcode, calls PopulateSenderArea,
	''' optionally re-derives the receiver area from the receiver's depot, and finally fills the
	''' telephone combo. Passing Nothing for cmbSendTelephone skips all telephone handling,
	''' including the default number.
	''' </summary>
	Public Shared Sub PopulateSender(lSenderID As Long, typConsignment As cls_TMS_Consignment, ByRef cmbSendTelephone As AdvancedTextBox.StdComboBox, typConnection As clsConnectionVars)
		Try
			Dim typSender As cls_SenderReceiver
			typSender = clsSenderReceiver.GetSenderReceiver(lSenderID, typConnection)
			With typSender
				typConsignment.SenderID = .ID
				typConsignment.SenderName = .Name
				typConsignment.SenderContactName = .ContactPerson
				typConsignment.SenderAddress = .Address
				' The address ID is read back from the address just assigned, so SenderAddressID
				' always matches SenderAddress. SenderManAddress is cleared to 0 whenever a sender
				' record is applied.
				typConsignment.SenderAddressID = typConsignment.SenderAddress.ID
				typConsignment.SenderManAddress = 0
				typConsignment.SenderAreaID = .PickupDeliveryAreaID
				typConsignment._SenderDirectDeliveryFlag = .DirectDeliveryFlag

				' The postcode fallback runs only when the DEFAULT_SENDER_RECEIVER_AREA preference
				' is not the No value and the sender record gave no area. It reads
				' typConsignment.Customer.ID, so Customer must already be set; otherwise a
				' NullReferenceException is raised and reported.
				If clsClientPreferences.GetClientPrefDefaultID("DEFAULT_SENDER_RECEIVER_AREA", typConnection) <> clsYesNoVar.No(typConnection) Then
					If typConsignment.SenderAreaID = 0 Then
						'If sender has no default area, look for one based on postcode (with customer override)
						Dim typPostCodeToDeliveryArea As cls_PostCodeToDeliveryArea
						typPostCodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer(typConsignment.SenderAddress.Suburb, typConsignment.SenderAddress.Postcode, typConsignment.Customer.ID, typConnection)
						' Only a debtor-specific override is accepted. A postcode match with area
						' 7 but _IsDebtorOverride false leaves SenderAreaID at 0.
						If typPostCodeToDeliveryArea.PickupDeliveryAreaID > 0 And typPostCodeToDeliveryArea._IsDebtorOverride Then
							typConsignment.SenderAreaID = typPostCodeToDeliveryArea.PickupDeliveryAreaID
						End If
					End If
				End If

				' Called only after SenderAreaID has been settled by the sender record or the
				' postcode lookup, so it sees the final sender area.
				PopulateSenderArea(typConsignment, typConnection)

				' This changes the receiver's area, not the sender's. For example, receiver 12
				' with sender area 5 looks up the depot record for receiver 12 and area 5. If that
				' record's AreaID is 9, ReceiverAreaID becomes 9. If no record is found (ID 0),
				' ReceiverAreaID is left unchanged.
				If typConsignment._UseSenderReceiverDepot And typConsignment.ReceiverID > 0 Then
					Dim typSenderReceiverDepot As cls_SenderReceiverDepot
					typSenderReceiverDepot = clsSenderReceiverDepot.GetSenderReceiverDepot_byArea(typConsignment.ReceiverID, typConsignment.SenderAreaID, typConnection)
					If typSenderReceiverDepot.ID > 0 Then
						typConsignment.ReceiverAreaID = typSenderReceiverDepot.AreaID
					End If
				End If

				'Default sender telephone from relevant telephone records
				If Not cmbSendTelephone Is Nothing Then
					' The list is cleared on each call, so it only ever holds numbers of the
					' current sender.
					cmbSendTelephone.Items.Clear()
					If Not IsNothing(typSender.Telephone) Then
						' Walks every telephone record of the sender. Numbers whose TELEPHONE_TYPE
						' parameter has FlagField1 0 are listed, and other types are skipped.
						' Among the listed numbers, one marked IsDefault 1 becomes
						' SenderTelephoneNo; if several are marked, the last one wins. If none is
						' marked, SenderTelephoneNo keeps its previous value.
						For iTmp = 0 To UBound(typSender.Telephone, 1)
							With typSender.Telephone(iTmp)
								Dim typParam As ManageParameters.cls_Param
								typParam = clsParamVar.GetClass(typConnection, "TELEPHONE_TYPE", .TelephoneTypeID, False)
								If typParam.FlagField1 = 0 Then
									cmbSendTelephone.Items.Add(.TelephoneNo)
									If .IsDefault = 1 Then
										typConsignment.SenderTelephoneNo = .TelephoneNo
									End If
								End If
							End With
						Next
					End If
				End If

			End With
		Catch ex As Exception
			' The failure is reported and swallowed, so any fields assigned before the exception
			' stay on the consignment.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub
#End Region

End Class
