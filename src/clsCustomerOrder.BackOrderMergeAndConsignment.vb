' Merges a customer's open back orders into the current pick-ticket order, and builds or updates a
' transport consignment from a customer order. MergeBackOrders finds other back orders with the
' same destination, warehouse and principal. It folds their lines into the current order's line
' list, adding quantities per product and converting units where they differ. It then marks each
' source order merged and refreshes allocations and status. CreateConsignment reads consignment
' and customer-order default settings and either loads an existing consignment or starts a new
' one. It copies sender, receiver, debtor, dates, freight, lines and extra charges onto it, saves
' it, and writes its number and ID back to the order. AddRelevantExtraChargesToConsignment and
' SetDeliveryDate are helpers called only from CreateConsignment, and every function here reports
' exceptions through the connection's handler instead of throwing.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports System.Linq
Imports CommonLibrary
Imports AdvancedTextBox

Partial Public Class clsCustomerOrder
    Implements iGetDetails

#Region "FUNCTIONS/SUBS - PRIVATE"

#Region "CUSTOMER_ORDER - DATABASE - CREATE"

#Region "MERGE BACK ORDERS"

    ''' <summary>
    ''' Returns True when no merge applies or the merge finished, and False only on a dataset error,
    ''' a failed status change or an exception. The current order's line list, line comments,
    ''' quantities and _HasMergedLines flag are changed in memory on typCustomerOrder.
    ''' </summary>
    Private Shared Function MergeBackOrders(ByVal typCustomerOrder As cls_CustomerOrder, _
                                            ByVal typConnection As clsConnectionVars) As Boolean

        Try

            'All backorders merge back into the current pick ticket.
            'Same customer order and product lines should be collated into one customer order line per product with a combined final quantity.

            Dim strSQL As String = ""
            Dim dsOrders As DataSet
            Dim typOriginalCustomerOrder As cls_CustomerOrder = Nothing
            Dim typOriginalCustomerOrderLine As cls_CustomerOrderLine = Nothing

            Dim lngPhysicalStatusID As Long

            ' Makes a repeat call on the same order object a no-op, so back-order quantities are
            ' not added a second time.
            If typCustomerOrder._HasMergedLines = True Then
                Return True
            End If

            ' The back-order query filters on DestinationID, so an order without a destination has
            ' nothing to match against.
            If typCustomerOrder.DestinationID = 0 Then
                Return True
            End If

            If clsClientPreferences.GetClientPrefDefaultID("USE_BACKORDER_MERGING", typConnection) <> clsYesNoVar.Yes(typConnection) Then
                Return True
            End If

            ' Maps the stored operational status ID to the physical status enum. Only orders at
            ' open pick tickets or exception can receive merged lines; every other status returns
            ' True untouched.
            lngPhysicalStatusID = clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", typCustomerOrder.OperationalStatusID, ManageParameters.ReturnTypes.Value, False)

            Select Case lngPhysicalStatusID
                Case CInt(eCustOrdPhysicalStatus.OpenPickTickets), _
                    CInt(eCustOrdPhysicalStatus.Exception)

                Case Else
                    Return True
            End Select

            'Check that the destination allows back order merging
            If clsSenderReceiver.GetSenderReceiver(typCustomerOrder.DestinationID, typConnection).MergeBackOrdersFlag <> YesNoType.Yes Then
                Return True
            End If

            'Find the back orders for the specified warehouse and customer
            strSQL = "SELECT ID, OrderNo + BackorderNo AS OrderNo, Reference " & _
                     "FROM CustomerOrder " & _
                     "WHERE OperationalStatusID IN("

            ' GetID turns each enum value into the stored status ID, giving an IN list of exactly
            ' the open-pick-ticket and exception IDs.
            strSQL &= CStr(clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", CInt(eCustOrdPhysicalStatus.OpenPickTickets), ManageParameters.ReturnTypes.Value, False))
            strSQL &= ", " & CStr(clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", CInt(eCustOrdPhysicalStatus.Exception), ManageParameters.ReturnTypes.Value, False))

            strSQL &= " ) " & "AND DestinationID = " & CStr(typCustomerOrder.DestinationID) & " " & _
                                "AND WarehouseID = " & CStr(typCustomerOrder.WarehouseID) & " " & _
                                "AND PrincipalID = " & CStr(typCustomerOrder.PrincipalID) & " "

            ' Rows whose BackOrderNo is '00' are excluded, so only back-order rows are picked up.
            ' Of the selected columns, only ID is read below, and Reference comes from the
            ' reloaded order.
            strSQL &= "AND BackOrderNo <> '00' "

            dsOrders = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Three outcomes: Error logs and fails, True (empty dataset) means nothing to merge
            ' and succeeds, and False means rows exist and the loop below runs.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsOrders)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return True
                Case TrueFalseErrorType.False
            End Select

            'We have orders to merge
            'Loop thru each order
            For Each drOrder As DataRow In dsOrders.Tables(0).Rows
                ' Each back order is reloaded in full with its lines, so its line objects can be
                ' compared with, or moved into, the current order.
                typOriginalCustomerOrder = clsCustomerOrder.GetCustomerOrder(drOrder("ID"), typConnection, True)
                clsCustomerOrderLine.Populate_CustomerOrderLines(typOriginalCustomerOrder, typConnection)

                For Each typMergeLine As cls_CustomerOrderLine In typOriginalCustomerOrder.CustomerOrderLines

                    'Find the product in the current order
                    typOriginalCustomerOrderLine = typCustomerOrder.CustomerOrderLines.Find(Function(prop) prop.ProductID = typMergeLine.ProductID)

                    ' Requiring ID > 0 means only already-saved lines are topped up. A matching
                    ' line with ID 0 counts as absent, and the back-order line is appended as a
                    ' separate line.
                    If Not typOriginalCustomerOrderLine Is Nothing AndAlso typOriginalCustomerOrderLine.ID > 0 Then
                        'QtyOrdered is allowed multiple UOMs. Need to do a conversion. Also need to add the Order Reference to the comment line to assist in tracking
                        If typOriginalCustomerOrderLine.Comment <> "" Then
                            typOriginalCustomerOrderLine.Comment &= ", "
                        End If
                        typOriginalCustomerOrderLine.Comment &= typOriginalCustomerOrder.Reference

                        ' Same unit: quantities add directly, so 5 plus 3 gives 8. Different unit:
                        ' the back-order quantity is first converted into the current line's unit
                        ' by GetUnitOfMeasureQty. For example, if the helper turns 2 of the
                        ' back-order unit into 24 of the line's unit, 24 is added.
                        If typOriginalCustomerOrderLine.ProductUOMID = typMergeLine.ProductUOMID Then
                            typOriginalCustomerOrderLine.QtyOrdered += typMergeLine.QtyOrdered
                        Else
                            typOriginalCustomerOrderLine.QtyOrdered += CDbl(clsUnitOfMeasure.GetUnitOfMeasureQty(typMergeLine.ProductUOMID, _
                                                                                                                 typOriginalCustomerOrderLine.ProductUOMID, _
                                                                                                                 CDec(typMergeLine.QtyOrdered), _
                                                                                                                 typConnection))
                        End If

                    Else
                        'Need to add the customer order line
                        typMergeLine.ID = 0
                        ' The back-order line becomes a new line of this order. Its ID is cleared,
                        ' and it is numbered from the last line in the list plus one, so a last
                        ' LineNumber of "3" gives "4". This needs at least one existing line with
                        ' a numeric LineNumber. Otherwise the index or the CDbl throws, and the
                        ' Catch returns False.
                        typMergeLine.LineNumber = CStr(CDbl(typCustomerOrder.CustomerOrderLines(typCustomerOrder.CustomerOrderLines.Count - 1).LineNumber) + 1)
                        ' The same line object is moved rather than copied. Clearing
                        ' _OrigProductID and repointing CustomerOrderID make it look like a fresh
                        ' line belonging to the current order.
                        typMergeLine._OrigProductID = 0
                        typMergeLine.CustomerOrderID = typCustomerOrder.ID
                        typMergeLine.Comment = typOriginalCustomerOrder.Reference

                        typCustomerOrder.CustomerOrderLines.Add(typMergeLine)
                    End If

                    ' Set only once a line has been processed, so a back order with no lines does
                    ' not flag the order as merged.
                    typCustomerOrder._HasMergedLines = True
                Next


                ' Each back order is marked merged right after its lines are folded in. A failure
                ' stops the loop at once: earlier back orders stay marked, and the in-memory
                ' changes to the current order remain.
                If SetStatusToMerged(typOriginalCustomerOrder, typConnection) = False Then
                    Return False
                End If
            Next

            If dsOrders.Tables(0).Rows.Count > 0 Then
                ' Allocations and status are recomputed because quantities and lines on the
                ' current order have just changed.
                PopulateAllocationsAndStatus(typCustomerOrder, typConnection)
            End If

            Return True

        Catch ex As Exception
            ' Any exception, including a conversion or line-number failure above, is logged under
            ' this method's name and reported as False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region

#Region "NEW - CONSIGNMENT FROM CUSTOMER ORDER"

    ''' <summary>
    ''' Returns True without creating anything for exception-status orders, or when creation is
    ''' deferred until confirmation. Returns False when the destination area or depot area is
    ''' missing, on an exception, or when the save or the order update fails. Otherwise it returns
    ''' the result of saving the consignment and then updating the order.
    ''' </summary>
    Private Shared Function CreateConsignment(ByVal typCustomerOrder As cls_CustomerOrder, _
                                              ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim blnOK As Boolean
            Dim typWarehouse As cls_WMS_Warehouse = Nothing
            Dim typPickupDeliveryArea As cls_PickupDeliveryArea = Nothing
            Dim typDefaultValueVarConsignment As clsDefaultValueVar = Nothing
            Dim typDefaultValueVarCustomerOrder As clsDefaultValueVar = Nothing
            Dim blnUseCommon As Boolean

            ' Orders in exception status get no consignment, and this is not treated as an error.
            If typCustomerOrder.OperationalStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Exception, typConnection) Then
                Return True
            End If

            If typDefaultValueVarConsignment Is Nothing Then
                ' Two default-value sets feed the rest of the method: consignment defaults such as
                ' numbering, dates, freight and transport mode, and customer-order defaults such
                ' as creation timing, line source and reference copying.
                typDefaultValueVarConsignment = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            End If

            If typDefaultValueVarCustomerOrder Is Nothing Then
                typDefaultValueVarCustomerOrder = New clsDefaultValueVar(typConnection, "CUSTOMER_ORDER")
            End If

            ' Common numbering needs both settings to be Yes. CUSTORD_USE_COMMON_NUMBER Yes with
            ' CONS_USE_COMMON_NUMBER No leaves blnUseCommon False.
            blnUseCommon = CBool(typDefaultValueVarCustomerOrder.GetValue_DefaultValue("CUSTORD_USE_COMMON_NUMBER") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID))
            If blnUseCommon = True Then
                'Only use the common number if the value CONS_USE_COMMON_NUMBER is also a Yes value 
                blnUseCommon = CBool(typDefaultValueVarConsignment.GetValue_DefaultValue("CONS_USE_COMMON_NUMBER") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID))
            End If

            ' When this subcontractor-number setting is Yes, the branch below skips common
            ' numbering even if blnUseCommon is True.
            Dim blnUseSubcontractorNo As Boolean = typDefaultValueVarConsignment.GetValue_DefaultValue("CONS_USE_SUBCONTRACTOR_NUMBER") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID)

            'Is the Create Consignment action set to occur when confirmed?
            If typDefaultValueVarCustomerOrder.GetValue_DefaultValue("CREATE_CONSIGN_IF_CONFIRMED") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) AndAlso typCustomerOrder.Principal.AllowPickSlipWithoutStock <> YesNoType.Yes AndAlso _
                typCustomerOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", CInt(eCustOrdPhysicalStatus.OpenPickTickets), ManageParameters.ReturnTypes.Value, False) Then
                ' When consignments are created only on confirmation, the principal does not allow
                ' pick slips without stock, and the order is still at open pick tickets, creation
                ' waits for a later status. True is returned so the caller carries on.
                Return True
            End If

            ' The warehouse supplies the sender details. The sender area is the pickup/delivery
            ' area flagged as the depot for the warehouse's depot.
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, typCustomerOrder.WarehouseID, False, False)

            typPickupDeliveryArea = clsPickupDeliveryArea.GetPickupDeliveryArea("WHERE DepotID = " & typWarehouse.DepotID & " AND DepotFlag = 1", typConnection)

            ' The receiver area is taken from DestinationAreaID, so an order without one cannot
            ' produce a consignment.
            If typCustomerOrder.DestinationAreaID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_1", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' An area ID of 0 is treated as "no depot area found" for the warehouse, and the
            ' message names the warehouse code.
            If typPickupDeliveryArea.ID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_2", MsgBoxStyle.Exclamation, typWarehouse.Code)
                Return False
            End If

            Dim typConsignment As New cls_TMS_Consignment

            ' Only a saved order flagged to create its consignment before despatch reuses one. The
            ' lookup goes first by the order's stored ConsignmentID, otherwise by CustomerOrderID
            ' while excluding one physical status. This stops a second consignment being added for
            ' the same order.
            If typCustomerOrder.ID > 0 And typCustomerOrder._CreateConsignmentBeforeDespatch = True Then
                'TKT - 0001806 - Importing a consignment reference that has already been used must not add a second consignment.
                If typCustomerOrder.ConsignmentID > 0 Then
                    typConsignment = clsConsignment.GetConsignment(typCustomerOrder.ConsignmentID, typConnection, False)
                Else
                    typConsignment = clsConsignment.GetConsignment("WHERE CustomerOrderID = " & CStr(typCustomerOrder.ID) & _
                                                                   " AND PhysicalStatusID <> " & CStr(clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", -1, ManageParameters.ReturnTypes.Value, False)), _
                                                                   typConnection, False)
                End If

                ' ID 0 means nothing was found and a fresh object is used. For an existing
                ' consignment, its extra charges are loaded so the duplicate check in
                ' AddRelevantExtraChargesToConsignment sees them.
                If typConsignment.ID = 0 Then
                    typConsignment = New cls_TMS_Consignment
                Else
                    Call clsConsignmentExtraCharge.GetConsignmentExtraCharges(typConsignment, typConnection, clsConsignmentExtraCharge.EnumConsignmentExtraChargesTable.ConsignmentExtraCharges, False)
                End If
            End If

            With typConsignment

                ' With common numbering and no subcontractor number, a new consignment takes the
                ' order's number: OrderNo "SO100" and BackOrderNo "01" give "SO100-01". The
                ' subcontractor branch sets only the reference. The last branch puts "SO100-01" in
                ' the reference instead of the number.
                If blnUseCommon = True And blnUseSubcontractorNo = False Then
                    If typConsignment.ID = 0 Then
                        .Consignment_Number = typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo
                    End If

                    'Added the customer order reference to the consignment reference
                    .Consignment_Reference = typCustomerOrder.Reference

                    ._UseSuppliedConsignmentNo = True
                ElseIf blnUseSubcontractorNo = True Then
                    'Use the order reference when creating a consignment from the despatch split process
                    .Consignment_Reference = typCustomerOrder.Reference
                Else
                    'Set the consignment ref as the cust ord + backorder
                    .Consignment_Reference = typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo
                End If

                ' An existing consignment keeps its original consignment date.
                If typConsignment.ID = 0 Then
                    .Consignment_Date = Today
                End If
                .Customer = typCustomerOrder.Customer
                ' The consignment debtor overrides the customer only when it is set and differs
                ' from it. A ConsignmentDebtorID of 0, or one equal to CustomerID, bills the
                ' order's customer.
                If typCustomerOrder.ConsignmentDebtorID > 0 And typCustomerOrder.ConsignmentDebtorID <> typCustomerOrder.CustomerID Then
                    ' if there is Consignment debtor, override with parameter value (CR 6008, TKT19373)
                    .DebtorID = typCustomerOrder.ConsignmentDebtorID
                Else
                    ' if no value for consignment debtor default to Customer Order customer
                    .DebtorID = typCustomerOrder.CustomerID
                End If
                ' The debtor record is reloaded for the chosen DebtorID, and its postal address is
                ' filled in through GetAddress.
                .Customer = clsDebtor.GetDebtor(.DebtorID, typConnection, True, False)
                Call clsAddress.GetAddress(typConnection, .Customer.PostalAddressID, .Customer.PostalAddress)

                .CustomerReference = typCustomerOrder.CustomerReference
                'Consignment Job Reference (Renamed from Purchase Order Ref)
                .Job_Reference = typCustomerOrder.JobReference
                'On consignments created from customer orders that have a charge type on the customer order populate the charge type on the consignment
                .ChargeTypeID = typCustomerOrder.ChargeTypeID

                .SenderAddressID = typWarehouse.AddressID

                .SenderAddress = typWarehouse.Address

                .SenderManAddress = 1
                .SenderName = typWarehouse.Description
                .SenderContactName = typWarehouse.ContactPerson
                .SenderAreaID = typPickupDeliveryArea.ID
                'CUSTOMER_ORDER_PHYSICAL_STATUS
                Select Case clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", typCustomerOrder._OrigOperationalStatusID, ManageParameters.ReturnTypes.Value, False)
                    ' The status is read from the order's original operational status. For
                    ' Complete, DespatchNoteCreated and FundingConfirmed, the pickup date is left
                    ' as it already stands on the consignment.
                    Case eCustOrdPhysicalStatus.Complete, eCustOrdPhysicalStatus.DespatchNoteCreated, eCustOrdPhysicalStatus.FundingConfirmed

                    Case Else
                        ' If the pickup date is optional, the order's delivery date is used when
                        ' set (Year > 1), otherwise the date is cleared. If it is not optional,
                        ' the pickup date is never before today, so a delivery date of yesterday
                        ' gives a pickup of today.
                        If typDefaultValueVarConsignment.GetValue_DefaultValue("PICKUP_DATE_OPTIONAL") = clsYesNoVar.Yes(typConnection) Then
                            If typCustomerOrder.DeliveryDate.Year > 1 Then
                                .PickupDate = typCustomerOrder.DeliveryDate
                            Else
                                .PickupDate = Nothing
                            End If
                        Else
                            If typCustomerOrder.DeliveryDate < Today Then
                                .PickupDate = Today
                            Else
                                .PickupDate = typCustomerOrder.DeliveryDate
                            End If
                        End If
                End Select

                ' Only default warehouse numbers whose TELEPHONE_TYPE code lookup returns 0 are
                ' used. If several qualify, the last one in the array wins.
                For Each typTelephone As cls_Telephone In typWarehouse.TelephoneNos

                    ' just map the default warehouse telephone number - this will be default telephone on cons
                    If typTelephone.IsDefault = 1 Then

                        If clsParamVar.GetValue(typConnection, "TELEPHONE_TYPE", ManageParameters.ReturnTypes.ID, typTelephone.TelephoneTypeID, ManageParameters.ReturnTypes.Code, False, False) = 0 Then
                            .SenderTelephoneNo = typTelephone.TelephoneNo
                        End If

                    End If
                Next

                'A warehouse has a single telephone record so set is as the sender telephone no - TKT19099
                If .SenderTelephoneNo = "" AndAlso typWarehouse.TelephoneNos.Length = 1 Then
                    ' Fallback for a warehouse with exactly one telephone record that is not
                    ' flagged default, still subject to the same type-code check.
                    If clsParamVar.GetValue(typConnection, "TELEPHONE_TYPE", ManageParameters.ReturnTypes.ID, typWarehouse.TelephoneNos(0).TelephoneTypeID, ManageParameters.ReturnTypes.Code, False, False) = 0 Then
                        .SenderTelephoneNo = typWarehouse.TelephoneNos(0).TelephoneNo
                    End If
                End If

                ' All receiver fields mirror the order's destination, including a manually entered
                ' address.
                .ReceiverID = typCustomerOrder.DestinationID
                .ReceiverAddressID = typCustomerOrder.DestinationAddressID
                .ReceiverManAddress = typCustomerOrder.DestinationManAddress
                .ReceiverAddress = typCustomerOrder.DestinationAddress
                .ReceiverName = typCustomerOrder.DestinationName
                .ReceiverContactName = typCustomerOrder.DestinationContactName
                .ReceiverTelephoneNo = typCustomerOrder.DestinationTelephoneNo
                .ReceiverAreaID = typCustomerOrder.DestinationAreaID

                ' New consignments start as Confirmed with financial status Entered. An existing
                ' consignment keeps both statuses.
                If typConsignment.ID = 0 Then
                    .PhysicalStatusID = CLng(Val(clsConsignmentStatusVar.GetValue(eConsignOperStatus.Confirmed, ManageParameters.ReturnTypes.ID, typConnection)))
                    .FinancialStatusID = CLng(Val(clsConsignmentFinancialStatusVar.GetValue(eConsignFinStatus.Entered, ManageParameters.ReturnTypes.ID, typConnection)))
                End If

                .Instructions = typCustomerOrder.Instructions
                .ChargeZoneID = typCustomerOrder.ChargeZoneID
                ' The original entering user is kept on an existing consignment, while the
                ' last-update user and time are refreshed on every run.
                If .EnteredByID = 0 Then .EnteredByID = typConnection.chlHandler.UserID
                .LastUpdated = Now
                .LastUserID = typConnection.chlHandler.UserID
                .User = typConnection.chlHandler.UserName

                .DateEntered = Now
                .AutoPickup = 1
                ._OrigAutoPickup = 1

                .CustomerOrderID = typCustomerOrder.ID

                .IsSpecialRequirements = typCustomerOrder.SpecialRequirements

                ' always set phystatus to confirmed!
                ._PhysicalStatusValue = eConsignOperStatus.Confirmed


                'Customer order joined to consignment
                If typDefaultValueVarCustomerOrder.GetValue("CHANGE_FREIGHT_TYPE_ON_UPDATE", clsDefaultValueVar.EnumReturnValue.DefaultValue) <> clsYesNoVar.GetValue(typConnection, YesNoType.No, ManageParameters.ReturnTypes.ID) Or .FreightTypeID = 0 Then

                    ' if repricing and "change freight type on update" is OFF (only time freight type is not populated from sender/receiver) don't set freight type
                    .FreightTypeID = clsSenderReceiver.GetSenderReceiver(.ReceiverID, typConnection).FreightTypeID  ' TKT19767
                    ' When CHANGE_FREIGHT_TYPE_ON_UPDATE is anything other than No, or no freight
                    ' type is set yet, the freight type is reset from the receiver's record. If
                    ' that gives 0, the consignment default is used. Val turns a non-numeric
                    ' default into 0.
                    If .FreightTypeID = 0 Then .FreightTypeID = CLng(Val(typDefaultValueVarConsignment.GetValue("FREIGHT_TYPE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                End If

                ' The subcontractor and charge account are copied only when the order has shipment
                ' details and a subcontractor.
                If typCustomerOrder.CustomerOrderShipmentDetails.Count > 0 And typCustomerOrder.SubcontractorID > 0 Then
                    .SubcontractorID = typCustomerOrder.SubcontractorID
                    ._SubContractor = clsSubcontractor.GetSubcontractor(.SubcontractorID, typConnection)
                    ._ChargeAccountID = typCustomerOrder.SubcontractorChargeAccountID
                End If

                ' These helpers read the consignment as filled in above, so they must run after
                ' the sender, receiver, debtor and freight assignments.
                clsConsignment.PopulateSenderArea(typConsignment, typConnection)

                clsConsignment.PopulateReceiverArea(typConsignment, typConnection)

                clsConsignment.SetChargeZone(typConsignment, typConnection)

                ' Depots are recalculated for a new consignment, or when the order's destination
                ' area differs from its original value.
                If typConsignment.ID = 0 Or (typCustomerOrder._OrigDestinationAreaID <> typCustomerOrder.DestinationAreaID) Then
                    clsConsignment.PopulateAreaDepots(typConsignment, typConnection, False)
                End If

                clsConsignment.PopulateChargeType(typConsignment, typConnection)

                ' An empty pickup date (Year 1) with a set order delivery date copies that date
                ' directly. Otherwise the date is calculated. When DELIVERY_DATE_OPTIONAL is Yes,
                ' this happens only if the order has a delivery date.
                If .PickupDate.Year = 1 And typCustomerOrder.DeliveryDate.Year > 1 Then
                    .DeliveryDate = typCustomerOrder.DeliveryDate
                Else
                    If typDefaultValueVarConsignment.GetValue_DefaultValue("DELIVERY_DATE_OPTIONAL") = clsYesNoVar.Yes(typConnection) Then
                        If typCustomerOrder.DeliveryDate.Year > 1 Then
                            SetDeliveryDate(typConsignment, typConnection)
                        End If
                    Else
                        SetDeliveryDate(typConsignment, typConnection)
                    End If
                End If

                ' The consolidated-child flag is only ever raised here, never cleared. It needs a
                ' sender/receiver/debtor default for this receiver with inward consolidation set
                ' to Yes.
                If .IsConsolidatedChild = YesNoType.No Then
                    Dim objSenderReceiverDefault As cls_SenderReceiverDefault

                    objSenderReceiverDefault = clsSenderReceiverDefault.GetSenderReceiverDefault(.SenderID, _
                                                                                                 .ReceiverID, _
                                                                                                 .DebtorID, _
                                                                                                 typConnection)
                    If objSenderReceiverDefault.ID > 0 AndAlso _
                       objSenderReceiverDefault.ReceiverID = .ReceiverID AndAlso _
                       objSenderReceiverDefault.ConsolidateInwardConsignments = YesNoType.Yes Then
                        .IsConsolidatedChild = YesNoType.Yes
                    End If

                End If

            End With

            ' Val turns a missing or non-numeric TRANSPORT_MODE default into 0 before it is passed
            ' to SetTransportMode.
            Dim lngTransportMode As Long = CLng(Val(typDefaultValueVarConsignment.GetValue("TRANSPORT_MODE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
            Call clsConsignment.SetTransportMode(typConsignment, lngTransportMode, typConnection)

            'ISS-0003121 - Add all cust order lines to consignment
            If typCustomerOrder.ConsignmentLines.Count > 0 Then
                'Already populated
                typConsignment.ConsignmentLines = typCustomerOrder.ConsignmentLines.ToArray

                ' Lines already built on the order are reused, and each is stamped with the
                ' consignment's final freight type.
                For Each ConsLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                    ConsLine.FreightTypeID = typConsignment.FreightTypeID
                Next
            Else
                ' Without prebuilt lines, a SHOW_CARRIER_TAB setting of Yes builds lines from the
                ' shipment details. Otherwise lines come from the order lines unless
                ' DESPATCH_EMPTY_LINES is Yes. In that case the consignment gets no lines and its
                ' physical status becomes Entered instead of Confirmed.
                If typDefaultValueVarCustomerOrder.GetValue_DefaultValue("SHOW_CARRIER_TAB") = clsYesNoVar.Yes(typConnection) Then
                    PopulateConsignmentLinesFromShipmentDetails(typConsignment, typCustomerOrder, typConnection, typDefaultValueVarCustomerOrder)
                ElseIf typDefaultValueVarCustomerOrder.GetValue_DefaultValue("DESPATCH_EMPTY_LINES") <> clsYesNoVar.Yes(typConnection) Then
                    PopulateConsignmentLines(typConsignment, typCustomerOrder, typConnection, typDefaultValueVarCustomerOrder)
                Else
                    typConsignment.ConsignmentLines = New cls_TMS_ConsignmentLine() {}
                    typConsignment.PhysicalStatusID = CLng(Val(clsConsignmentStatusVar.GetValue(eConsignOperStatus.Entered, ManageParameters.ReturnTypes.ID, typConnection)))
                End If
            End If

            ' This setting can overwrite the reference chosen in the numbering block above, but
            ' only with a non-empty order reference.
            If typDefaultValueVarCustomerOrder.GetValue_DefaultValue("ORDER_REF_TO_CON_REF") = clsYesNoVar.Yes(typConnection) Then
                If typCustomerOrder.Reference <> "" Then
                    typConsignment.Consignment_Reference = typCustomerOrder.Reference
                End If
            End If

            ' set sender name to customer name
            If typDefaultValueVarCustomerOrder.GetValue_DefaultValue("CUST_NAME_TO_SENDER_NAME") = clsYesNoVar.Yes(typConnection) Then
                ' Replaces the warehouse description set as sender name earlier.
                typConsignment.SenderName = typCustomerOrder.Customer.DebtorName
            End If

            'ISS-0003078
            Call AddRelevantExtraChargesToConsignment(typConnection, typCustomerOrder, typConsignment)

            'Now add the transport extra charge 
            'TKT - 0001957 - Added currency conversions - The consignment entry already converts the transport extra charge so need to do exactly the same thing
            'The consignment entry now catches the currency ID change and adds the transport charge with its currency conversions.
            Call clsConsignment.AddTransportExtraCharge(typConsignment, typConnection)

            ' Charges are added first. Then, with the carrier tab in use, the subcontractor
            ' calculation method and zone are filled in from the subcontractor and receiver
            ' address.
            If typDefaultValueVarCustomerOrder.GetValue_DefaultValue("SHOW_CARRIER_TAB") = clsYesNoVar.Yes(typConnection) Then
                'ISS-0002176 reflect that the subcontractor is being selected on the carriers screen.  So we now make a call
                'To populate the subcontractor calculation method and zone.
                clsConsignment.PopulateSubcontractorCalcMethod(typConsignment, typConsignment.SubcontractorID, typConnection)
                clsConsignment.PopulateSubcontractorZone(typConsignment, typConsignment.SubcontractorID, typConsignment.ReceiverAddressID, typConnection)
            End If

            If typConsignment.ID > 0 Then
                ' An existing consignment is updated and a new one inserted. The order is then
                ' pointed at whatever ID and number typConsignment holds after the save.
                blnOK = clsConsignment.UpdateConsignment(typConsignment, typConnection, True, 0)
            Else
                blnOK = clsConsignment.InsertConsignment(typConsignment, typConnection, True, False, False, "", 0)
            End If

            If blnOK = True Then
                Dim strSQL As String = ""

                ' The order's consignment link is written with GetSQL_Update_CustomerOrder in its
                ' own ExecTransaction call, and that call's result becomes the return value.
                typCustomerOrder.ConsignmentReference = typConsignment.Consignment_Number
                typCustomerOrder.ConsignmentID = typConsignment.ID

                strSQL = GetSQL_Update_CustomerOrder(typCustomerOrder, typConnection)

                blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)

                'Associate the newly created consignment with the customer order object 
                typCustomerOrder._NewConsignment = typConsignment

            End If

            Return blnOK

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True when at least one new charge was added, or when the consignment is credited,
    ''' invoiced or final rated. Returns False when either argument is Nothing, nothing was added,
    ''' or an exception occurred. New charges are appended to typConsignment.ExtraChargeLines.
    ''' </summary>
    Private Shared Function AddRelevantExtraChargesToConsignment(ByVal typConnection As clsConnectionVars, ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConsignment As cls_TMS_Consignment) As Boolean

        Dim blnOK As Boolean = False

        Try

            If typCustomerOrder Is Nothing Then
                Return blnOK
            End If

            If typConsignment Is Nothing Then
                Return blnOK
            End If

            Dim lstConsignmentExtraCharges1 As New List(Of cls_TMS_ConsignmentExtraCharges)
            Dim blnOverrideToAdd As Boolean = False
            Dim lstConsignmentExtraCharges2 As List(Of cls_TMS_ConsignmentExtraCharges)

            'Do not want to add charges to an Invoiced Consignment.
            If typConsignment.ID > 0 Then
                ' A saved consignment that is credited, invoiced or final rated gets no new
                ' charges.
                Select Case clsParamVar.GetEnum(typConnection, "CONSIGN_FIN_STATUS", typConsignment.FinancialStatusID, ManageParameters.ReturnTypes.Value, False)
                    Case eConsignFinStatus.Creditted, eConsignFinStatus.Invoiced, eConsignFinStatus.Final_Rated
                        Return True
                End Select
            End If

            If Not typCustomerOrder.CustomerOrderExtraCharges Is Nothing Then

                For Each typCustomerOrderExtraCharges As cls_CustomerOrderExtraCharges In typCustomerOrder.CustomerOrderExtraCharges

                    ' The order charge's ChargeID is looked up in SERVICE_CODE, and NumField1
                    ' gives the extra charge to add. A result of 0, including a non-numeric value
                    ' turned by Val, means the charge is not carried to the consignment.
                    Dim lngServiceCodeID As Long = CLng(Val(clsParamVar.GetValue(typConnection, "SERVICE_CODE", ManageParameters.ReturnTypes.ID,
                                                                     typCustomerOrderExtraCharges.ChargeID, ManageParameters.ReturnTypes.NumField1, False, False)))

                    'Only adding the message relevant extra charges issue-0003078
                    If lngServiceCodeID > 0 Then

                        ' The charge is skipped if the consignment already holds a line with that
                        ' ChargeID. Charges queued earlier in this loop are not checked, so two
                        ' order charges mapping to the same service code both get added.
                        blnOverrideToAdd = True

                        If Not typConsignment.ExtraChargeLines Is Nothing Then
                            If typConsignment.ExtraChargeLines.Where(Function(prop) prop.ChargeID = lngServiceCodeID).ToList.Count > 0 Then
                                blnOverrideToAdd = False
                            End If
                        End If

                        'Add the extra charge
                        If blnOverrideToAdd = True Then
                            'Add the consignment extra charge
                            Dim typConsignmentExtraCharge As New cls_TMS_ConsignmentExtraCharges
                            Dim typExtraCharge As cls_ExtraCharge = Nothing

                            ' The description, account, fuel levy and code come from the extra
                            ' charge master record. Quantity is 1 and all amounts are 0, leaving
                            ' pricing to later processing.
                            typExtraCharge = clsExtraCharge.GetExtraCharge(lngServiceCodeID, typConnection)
                            'Take the details from the extra charge master file not the customer order extra charge

                            typConsignmentExtraCharge.ChargeID = lngServiceCodeID
                            typConsignmentExtraCharge.ConsignmentID = 0
                            typConsignmentExtraCharge.Description = typExtraCharge.Description
                            typConsignmentExtraCharge.GLAccountID = typExtraCharge.GLAccountID
                            typConsignmentExtraCharge.Override = YesNoType.No
                            typConsignmentExtraCharge.Quantity = 1
                            typConsignmentExtraCharge.Rate = 0
                            typConsignmentExtraCharge.FixedAmount = 0
                            typConsignmentExtraCharge.Total = 0
                            typConsignmentExtraCharge._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                            typConsignmentExtraCharge._ChargeCode = typExtraCharge.Code

                            lstConsignmentExtraCharges1.Add(typConsignmentExtraCharge)

                            blnOK = True

                        End If
                    End If

                Next
            End If

            ' Existing charge lines keep their order, and the new ones are appended after them
            ' before the array is replaced.
            lstConsignmentExtraCharges2 = New List(Of cls_TMS_ConsignmentExtraCharges)

            If Not typConsignment.ExtraChargeLines Is Nothing Then
                lstConsignmentExtraCharges2 = typConsignment.ExtraChargeLines.ToList
            End If

            For Each typConsignmentExtraCharge1 As cls_TMS_ConsignmentExtraCharges In lstConsignmentExtraCharges1
                lstConsignmentExtraCharges2.Add(typConsignmentExtraCharge1)
            Next

            typConsignment.ExtraChargeLines = lstConsignmentExtraCharges2.ToArray

        Catch ex As Exception
            ' An exception discards any True set earlier, and the array is not replaced unless the
            ' failure came after assignment.
            blnOK = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' Leaves the delivery date alone once an actual delivery date is recorded (Year &gt; 1).
    ''' Otherwise it asks GetDeliveryDate with Date.MinValue as the third argument. Exceptions are
    ''' logged but not passed on, so CreateConsignment continues.
    ''' </summary>
    Private Shared Sub SetDeliveryDate(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars)

        Try

            'TKT - 0006835 - Dont update the delivery date if the consignment is booked i.e. Actuals is populated.
            If typConsignment.ActualDeliveryDate.Year > 1 Then
                Exit Sub
            End If

            typConsignment.DeliveryDate = clsConsignment.GetDeliveryDate(typConsignment, typConnection, Date.MinValue)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#End Region

#End Region


End Class
