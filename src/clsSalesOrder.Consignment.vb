' Turns a sales order into one or more transport consignments and keeps them matched to the order.
' CreateConsignment checks the destination area, the sender warehouse area and the charge zone,
' and builds a consignment header from the order. It then either passes that header to
' SplitConsignments or fills its lines through PopulateConsignmentLines and inserts a single
' consignment. Each inserted consignment is linked back through
' UpdateSalesOrderConsignmentReference, which points the order lines at the consignment ID and
' rebuilds the order's consignment reference text. UpdateConsignment later rewrites the receiver
' and lines of the consignment attached to the first order line and marks surplus lines for
' deletion.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports DevExpress.XtraRichEdit.Layout
Imports DevExpress.XtraScheduler.Internal
Imports iTextSharp.text.pdf
Imports ManageParameters
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Reflection.Emit
Imports System.Web.UI
Imports System.Windows

Partial Public Class clsSalesOrder
    Implements iGetDetails

#Region "DEBTOR CONSIGNMENT"

    ''' <summary>
    ''' Create Saleable Warehouse to Customer Delivery Consignment from Sales Order.
    ''' </summary>
    ''' <param name="typSalesOrder">Sales Order Object</param>
    ''' <param name="bUseShippedQty">If TRUE create consignment using the Shipped Quantity.</param>
    ''' <param name="bWithinTxn">If TRUE inner transaction.</param>
    ''' <param name="typConnection">Connection Variable</param>
    ''' <param name="lPreferManifestID">holds the option of discovering the storage area depots and obtaining a manifest</param>
    ''' <returns>TRUE if successful</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateConsignment(ByVal typSalesOrder As cls_SalesOrder _
                                             , ByVal bUseShippedQty As Boolean _
                                             , ByVal bWithinTxn As Boolean _
                                             , ByVal typConnection As clsConnectionVars _
                                             , Optional ByVal lPreferManifestID As Long = Nothing) As Boolean

        ' Result carried through the split or single path, the auto-manifest step and the commit;
        ' the method returns False as soon as any of them fails.
        Dim bOK As Boolean = True
        ' Set only when this method opens its own transaction, so the Catch block rolls back only
        ' a transaction it owns and leaves an outer one to the caller.
        Dim bTxnStarted As Boolean = False
        Try
            Dim typConsignment As New cls_TMS_Consignment
            Dim typZone As New cls_ChargeZone
            ' Two separate default sets are read: CONSIGNMENT supplies the charge zone, transport
            ' mode and freight type, and SALES_ORDER supplies the area, warehouse-area and
            ' auto-manifest settings.
            Dim typDefault_CN As New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            Dim typDefault_SO As New clsDefaultValueVar(typConnection, "SALES_ORDER")
            Dim eConsignStatus As eConsignOperStatus
            Dim sMsg As String = ""
            Dim arlSalesOrderLines As New List(Of cls_SalesOrderLine)
            Dim bSplitRequired As Boolean
            Dim bUseDespWarehouseArea As Boolean = False
            Dim bConsCreatedWithNoLines As Boolean = False

            ' An order with no destination area falls back to the SALES_ORDER DEFAULT_AREA value
            ' before the check below.
            If typSalesOrder.DestinationAreaID = 0 Then
                typSalesOrder.DestinationAreaID = typDefault_SO.GetValue_DefaultValue("DEFAULT_AREA")
            End If

            ' Still zero means neither the order nor the defaults give an area, so the method
            ' stops here, before any transaction is opened or any row is written.
            If typSalesOrder.DestinationAreaID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_4", MsgBoxStyle.Exclamation, New String() {})
                Return False
            End If

            ' Only the destination area's DepotID is used later, as one end of the charge zone
            ' lookup.
            Dim typDestinationArea As cls_PickupDeliveryArea = clsPickupDeliveryArea.GetPickupDeliveryArea(typSalesOrder.DestinationAreaID, typConnection)

            'Setup Yes/No Variables
            bUseDespWarehouseArea = (Val(typDefault_SO.GetValue("DESP_WAREHOUSE_AREA", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = _
                                     clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID))

            'Check Consignment Warehouse / Sender
            Dim typSenderWarehouse As cls_WMS_Warehouse = clsWarehouse.GetWarehouse(typConnection, typSalesOrder.SalesOrderLines(0).WarehouseID, True, False)
            ' The sender warehouse comes from the first sales order line only, so the order must
            ' have at least one line. The warehouse's address and telephone numbers are loaded
            ' into that object so they can be copied into the sender fields.
            clsAddress.GetAddress(typConnection, typSenderWarehouse.AddressID, typSenderWarehouse.Address)

            typSenderWarehouse.TelephoneNos = clsTelephone.Populate_Telephone(typConnection, ReferenceType.WAREHOUSE, typSenderWarehouse.ID)

            'Get Sender Area
            Dim typSenderArea As cls_PickupDeliveryArea


            ' When DESP_WAREHOUSE_AREA equals the Yes parameter ID, the sender area is found by
            ' mapping the warehouse's suburb and postcode through the customer-specific postcode
            ' table. Otherwise it is the area flagged as the depot area of the warehouse's depot.
            If bUseDespWarehouseArea Then

                typSenderArea = clsPickupDeliveryArea.GetPickupDeliveryArea(clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer(typSenderWarehouse.Address.Suburb, typSenderWarehouse.Address.Postcode, typSalesOrder.CustomerID, typConnection).PickupDeliveryAreaID, typConnection)

            Else

                ' The lookup is given a WHERE clause built from the depot ID and the numeric Yes
                ' value. For depot 7 and a Yes value of 1 it reads "WHERE DepotID = 7 AND
                ' DepotFlag = 1".
                typSenderArea = clsPickupDeliveryArea.GetPickupDeliveryArea("WHERE DepotID = " & CStr(typSenderWarehouse.DepotID) & " AND DepotFlag = " & CStr(CInt(DBConnector.YesNoType.Yes)), typConnection)

            End If

            ' A zero ID means no area matched. Each lookup mode reports through its own message
            ' key, with the warehouse code as the message argument.
            If typSenderArea.ID = 0 Then
                If bUseDespWarehouseArea Then
                    typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_12", MsgBoxStyle.Exclamation, {typSenderWarehouse.Code})
                    Return False
                End If

                typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_5", MsgBoxStyle.Exclamation, {typSenderWarehouse.Code})
                Return False
            End If

            'Get Charge Zone
            typZone = clsChargeZone.GetChargeZoneByDepot(typSenderArea.DepotID, typDestinationArea.DepotID, typConnection)
            ' The zone is first looked up from the sender and destination depots. Only if no zone
            ' matches is the CN_CHARGE_ZONE default tried, and only when that default is a
            ' positive number.
            If typZone.ID = 0 Then 'Find Default Zone
                Dim lZone_ID As Long = CLng(Val(typDefault_CN.GetValue("CN_CHARGE_ZONE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                If lZone_ID > 0 Then
                    typZone = clsChargeZone.GetChargeZone(lZone_ID, typConnection)
                End If
            End If

            ' Without a zone the consignment cannot be charged, so creation stops. This is still
            ' before the transaction, so there is nothing to roll back.
            If typZone.ID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_6", MsgBoxStyle.Exclamation, {typSenderWarehouse.Code})
                Return False
            End If

            'Start Transaction
            If bWithinTxn = False Then
                ' The transaction starts only after every validation has passed. The early Return
                ' False paths above therefore never leave an open transaction.
                typConnection.dbcConnector.BeginTransaction()
                bTxnStarted = True
            End If

            'Setup Consignment.
            With typConsignment
                ' The reference joins the order number and back-order number, so order 1234 with
                ' back order 0 gives "1234-0".
                .Consignment_Reference = CStr(typSalesOrder.OrderNo) & "-" & CStr(typSalesOrder.BackOrderNo)
                .Consignment_Date = Today
                .DebtorID = typSalesOrder.CustomerID

                .CustomerReference = typSalesOrder.CustomerReference

                .SenderAddressID = typSenderWarehouse.AddressID
                .SenderAddress = typSenderWarehouse.Address
                ' The sender address is copied in full from the warehouse and flagged as a manual
                ' address rather than left as a reference alone.
                .SenderManAddress = YesNoType.Yes
                .SenderName = typSenderWarehouse.Description
                .SenderContactName = typSenderWarehouse.ContactPerson
                .SenderAreaID = typSenderArea.ID
                .SenderTelephoneNo = clsTelephone.GetDefaultPhoneFax(typSenderWarehouse.TelephoneNos, TelephoneType.Telephone, typConnection)
                ' Called only after SenderAreaID is assigned, because it receives just the
                ' consignment object. PopulateReceiverArea below follows the same order after
                ' ReceiverAreaID is set.
                clsConsignment.PopulateSenderArea(typConsignment, typConnection)

                .ReceiverID = typSalesOrder.DestinationID
                .ReceiverAddressID = typSalesOrder.DestinationAddressID
                .ReceiverManAddress = typSalesOrder.DestinationManAddress
                .ReceiverAddress = typSalesOrder.DestinationAddress
                .ReceiverName = typSalesOrder.DestinationName
                .ReceiverContactName = typSalesOrder.DestinationContactName
                .ReceiverTelephoneNo = typSalesOrder.DestinationTelephoneNo
                .ReceiverAreaID = typSalesOrder.DestinationAreaID
                clsConsignment.PopulateReceiverArea(typConsignment, typConnection)

                ' New consignments always start with the Entered financial status, converted from
                ' the parameter's ID.
                .FinancialStatusID = Val(clsConsignmentFinancialStatusVar.GetValue(eConsignFinStatus.Entered, _
                                                                ManageParameters.ReturnTypes.ID, typConnection))

                .Instructions = typSalesOrder.Instructions

                .ChargeZoneID = typZone.ID
                .EnteredByID = typConnection.chlHandler.UserID
                .LastUpdated = Now
                .LastUserID = typConnection.chlHandler.UserID
                .User = typConnection.chlHandler.UserName
                .DateEntered = Now

                .AutoPickup = YesNoType.Yes
                .CustomerOrderID = typSalesOrder.ID
                .PricedOK = YesNoType.Yes

                .PickupDate = Today
                ' The order's requested date is kept only if it can be met. With pickup on Monday
                ' and TransitDays = 3, arrival is Thursday: a requested Wednesday is replaced by
                ' the date from GetDeliveryDate, but a requested Friday is kept.
                If .PickupDate.AddDays(typZone.TransitDays) > typSalesOrder.DeliveryDate Then
                    .DeliveryDate = clsConsignment.GetDeliveryDate(typConsignment, typConnection, Date.MinValue)
                Else
                    .DeliveryDate = typSalesOrder.DeliveryDate
                End If
                .DeliveryTimeFrom = typSalesOrder.DeliveryTimeFrom
                .DeliveryTimeTo = typSalesOrder.DeliveryTimeTo

                .SubcontractorID = typSalesOrder.SubcontractorID

                'Get Defaults.
                .TransportModeID = typSalesOrder.TransportModeID
                ' A zero transport mode on the order falls back to the CONSIGNMENT TRANSPORT_MODE
                ' default. The freight type always comes from the default.
                If .TransportModeID = 0 Then
                    .TransportModeID = CLng(Val(typDefault_CN.GetValue("TRANSPORT_MODE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                End If

                .FreightTypeID = CLng(Val(typDefault_CN.GetValue("FREIGHT_TYPE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))

                ' Runs after both the sender and receiver areas are set, so the depots are
                ' resolved from the final areas.
                clsConsignment.PopulateAreaDepots(typConsignment, typConnection, False)

                ' Confirmed is chosen only when both the transport mode and the freight type are
                ' non-zero; if either is missing the consignment stays Entered. The auto-manifest
                ' step further down acts only on Confirmed.
                If .TransportModeID = 0 Or .FreightTypeID = 0 Then eConsignStatus = eConsignOperStatus.Entered Else eConsignStatus = eConsignOperStatus.Confirmed

                .PhysicalStatusID = Val(clsConsignmentStatusVar.GetValue(eConsignStatus, _
                                                                ManageParameters.ReturnTypes.ID, typConnection))
                ' The enum value is kept beside the stored status ID.
                ._PhysicalStatusValue = eConsignStatus
            End With
            ' _typDefault is a shared field. It is created on the first call with that call's
            ' connection and then reused by every later call.
            If _typDefault Is Nothing Then _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")

            ' SO_SPLIT_CONSIGNMENT chooses between the split path and the single-consignment path.
            ' SO_CREATE_CONSIGNMENT_WITH_NO_LINES is used only on the single path.
            bSplitRequired = clsCommonFunctions.DetermineYesNoBoolean(_typDefault.GetValue("SO_SPLIT_CONSIGNMENT", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)
            bConsCreatedWithNoLines = clsCommonFunctions.DetermineYesNoBoolean(_typDefault.GetValue("SO_CREATE_CONSIGNMENT_WITH_NO_LINES", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)

            If bSplitRequired Then 'Split the Consignment Physical Split, into bulk / Logistics.

                'Create the Consignments.
                sMsg = SplitConsignments(typConsignment, typSalesOrder, bUseShippedQty, typConnection)
                ' SplitConsignments returns the joined consignment numbers, or an empty string on
                ' failure. An order with no positive-quantity lines also yields an empty string
                ' and is treated as a failure.
                bOK = sMsg <> ""
            Else 'It is not Required to Split

                ' When the no-lines setting is off, lines are copied from the order. When it is
                ' on, the consignment is inserted with an empty line array.
                If Not bConsCreatedWithNoLines Then  'Just COPY the Sales Order Lines directly to the Consignment. This is used for Parameter 'SO_CREATE_CONSIGNMENT_WITH_NO_LINES'
                    bOK = PopulateConsignmentLines(typConsignment, typSalesOrder, bUseShippedQty, typConnection)
                Else
                    ' Only PhysicalStatusID is reset to Entered here. eConsignStatus keeps the
                    ' value chosen above.
                    typConsignment.ConsignmentLines = {}
                    'Set the Status to Entered to prevent the Consignment from creating the lines automatically.
                    typConsignment.PhysicalStatusID = Val(clsConsignmentStatusVar.GetValue(eConsignOperStatus.Entered _
                                                        , ManageParameters.ReturnTypes.ID, typConnection))
                End If


                'Insert into Database.
                If bOK Then bOK = clsConsignment.InsertConsignment(typConsignment, typConnection, True, False, False, "", 0)
                ' The number assigned during the insert becomes the text shown in the confirmation
                ' message.
                sMsg = typConsignment.Consignment_Number

                'Link the Sales Order Lines to the Consignment
                'Hanlde the Logistics Items.
                For I As Integer = 0 To typSalesOrder.SalesOrderLines.Count - 1
                    ' Every order line is linked, including lines that PopulateConsignmentLines
                    ' skipped for zero quantity, promotion pricing or sundry status.
                    arlSalesOrderLines.Add(typSalesOrder.SalesOrderLines(I))
                Next

                ' True is passed as bWithinTxn so the link update joins the current transaction
                ' instead of opening one.
                If bOK Then
                    bOK = UpdateSalesOrderConsignmentReference(sMsg, typConsignment.ID, arlSalesOrderLines, typConnection, True)
                End If

            End If 'There is no Split


            'Display the Consignment Information.
            If bOK Then
                ' Shown only on success. On the split path sMsg lists all created numbers
                ' separated by commas.
                typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_9", MsgBoxStyle.Information, {sMsg})
            End If

            'Auto Manifest Consignment.----------------------------------------------------------------------------
            Dim bAutoMani As Boolean = typDefault_SO.GetValue_DefaultValue("AUTO_CREATE_MISSING_MANIFEST") = clsYesNoVar.Yes(typConnection)
            ' All four conditions must hold: AUTO_CREATE_MISSING_MANIFEST is Yes, the order has a
            ' delivery run, the consignment is Confirmed and every earlier step succeeded.
            If bAutoMani = True And typSalesOrder.DeliveryRunID > 0 _
            And eConsignStatus = eConsignOperStatus.Confirmed And bOK = True Then 'Can Only Auto Manifest a Confirmed Consignment
                bOK = AutoManifestConsignment(typSalesOrder, typConsignment, True, typConnection, bAutoMani, lPreferManifestID)
            End If
            '---------------------------------------------------------------------------------------------------------

            'Commit Transaction
            If bWithinTxn = False Then
                ' A failed commit is handled like any other failure: it rolls back and reports the
                ' connector's last error. When running inside an outer transaction, the caller
                ' receives bOK and decides instead.
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
                If bOK = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
            End If
            Return bOK


        Catch ex As Exception
            ' Any exception undoes this method's own inserts. Inside an outer transaction nothing
            ' is rolled back here, and False is returned to the caller.
            If bTxnStarted Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Split Consignment by taking account of charge zone, pallet consignments and bulk etc.
    ''' </summary>
    ''' <param name="typConsignment">Consignment Object.</param>
    ''' <param name="typSalesOrder">Sales Order Object.</param>
    ''' <param name="bUseShippedQty">If True USE shipped Qty, Else use Ordered Qty.</param>
    ''' <param name="typConnection">Connection Variable.</param>
    ''' <returns>Created Consignment Numbers else empty string if Failed.</returns>
    ''' <remarks></remarks>
    Private Shared Function SplitConsignments(ByVal typConsignment As cls_TMS_Consignment _
                                              , ByVal typSalesOrder As cls_SalesOrder _
                                              , ByVal bUseShippedQty As Boolean _
                                              , ByVal typConnection As clsConnectionVars) As String

        ' Stays empty and is returned after any Exit Try or exception, so the caller sees a failed
        ' split as an empty string even if some consignments were already inserted.
        Dim sMsg As String = ""
        Try
            Dim iCount As Integer
            Dim sCons_Numb As String = ""
            Dim bOK As Boolean
            Dim typConsignmentLine As cls_TMS_ConsignmentLine
            Dim typNewConsignment As cls_TMS_Consignment
            Dim arlSalesOrderLines As New List(Of cls_SalesOrderLine)
            Dim typProdType As ManageParameters.cls_Param

            'Create a Copy of the Orignal Consignment.
            Dim typConsignmentCopy As cls_TMS_Consignment = typConsignment.Clone

            'Create Exceptional Bulk Consignment 
            For I As Integer = 0 To typSalesOrder.SalesOrderLines.Count - 1

                ' This loop writes _ProductTypeID, _FreightTypeID and _Bulk onto the sales order
                ' lines themselves. The second loop depends on _Bulk having been set here.
                With typSalesOrder.SalesOrderLines(I)
                    'Determine the Freight Type by Obtaining the Product Type from the Product Code.
                    ._ProductTypeID = clsProduct.GetProduct(typConnection, .ProductID, False, True).ProductTypeID

                    ' The product type parameter supplies two values: NumField1 is used as the
                    ' line's freight type, and FlagField1 = Yes marks the line as bulk.
                    typProdType = typConnection.prmParameters.GetParamClass("PRODUCT_TYPE", ._ProductTypeID)
                    ._FreightTypeID = typProdType.NumField1
                    'Invoice Freight Type at Standard Rate.
                    ._Bulk = (typProdType.FlagField1 = YesNoType.Yes)

                    'This is Exceptional Bulk.
                    If ._Bulk = False AndAlso ((bUseShippedQty = True AndAlso .QtyShipped > 0) _
                    OrElse (bUseShippedQty = False AndAlso .QtyOrdered > 0)) Then

                        ' Non-bulk lines with a positive quantity all go onto the caller's
                        ' consignment object as one consignment. The copy taken earlier does not
                        ' receive these lines.
                        arlSalesOrderLines.Add(typSalesOrder.SalesOrderLines(I))

                        ' The array grows by one slot per accepted line. iCount is both the
                        ' zero-based slot and, plus one, the line number.
                        ReDim Preserve typConsignment.ConsignmentLines(iCount)
                        typConsignmentLine = New cls_TMS_ConsignmentLine
                        With typConsignmentLine
                            .LineNumber = iCount + 1
                            .Reference = typSalesOrder.SalesOrderLines(I)._ProductCode
                            .Description = typSalesOrder.SalesOrderLines(I)._ProductDesc & " (" & typSalesOrder.SalesOrderLines(I)._ProductUOMCode & ")"
                            .ProductID = typSalesOrder.SalesOrderLines(I).ProductID
                            If bUseShippedQty = True Then
                                .Items = typSalesOrder.SalesOrderLines(I).QtyShipped
                            Else
                                .Items = typSalesOrder.SalesOrderLines(I).QtyOrdered
                            End If

                            ' A product type with freight type 0 falls back to the header's
                            ' freight type.
                            If typSalesOrder.SalesOrderLines(I)._FreightTypeID = 0 Then
                                .FreightTypeID = typConsignment.FreightTypeID
                            Else
                                .FreightTypeID = typSalesOrder.SalesOrderLines(I)._FreightTypeID
                            End If
                            typConsignment.ConsignmentLines(iCount) = typConsignmentLine
                        End With
                        iCount += 1

                    End If
                End With
            Next


            ' The combined non-bulk consignment is inserted only if at least one line qualified.
            ' If none did, sCons_Numb stays empty and only bulk consignments follow.
            If iCount > 0 Then  'Insert Exceptional Bulk Consignment.
                'Insert into Database.
                bOK = clsConsignment.InsertConsignment(typConsignment, typConnection, True, False, False, "", 0)

                ' Exit Try jumps to the final Return sMsg, which yields an empty string.
                If bOK = False Then Exit Try

                sCons_Numb = typConsignment.Consignment_Number

                'Link the Sales Order Lines to the Consignment
                'Handle the Logistics Items.
                If bOK Then bOK = UpdateSalesOrderConsignmentReference(sCons_Numb, typConsignment.ID, arlSalesOrderLines, typConnection, True)
                ' If linking the lines fails, the method stops before any bulk consignment is
                ' created.
                If bOK = False Then Exit Try

                ' The list is emptied so the next link call sends only the lines of the next
                ' consignment.
                arlSalesOrderLines.Clear()
            End If


            'Create Copy of the Consignment & create a consignment per line, this is for FTL Items.
            For I As Integer = 0 To typSalesOrder.SalesOrderLines.Count - 1

                ' Each bulk line with a positive quantity gets a consignment of its own. Three
                ' bulk lines give three consignments, each with a single line.
                With typSalesOrder.SalesOrderLines(I)
                    If ._Bulk = True AndAlso ((bUseShippedQty = True AndAlso .QtyShipped > 0) _
                    OrElse (bUseShippedQty = False AndAlso .QtyOrdered > 0)) Then

                        arlSalesOrderLines.Add(typSalesOrder.SalesOrderLines(I))
                        ' Each bulk consignment is cloned from the copy taken before the combined
                        ' insert, so it starts from the header as built by the caller.
                        typNewConsignment = typConsignmentCopy.Clone
                        ' ReDim without Preserve replaces any lines the copy held with a single
                        ' empty slot.
                        ReDim typNewConsignment.ConsignmentLines(0)

                        'Populate Consignment Line.
                        typConsignmentLine = New cls_TMS_ConsignmentLine
                        With typConsignmentLine
                            .LineNumber = 1
                            .Reference = typSalesOrder.SalesOrderLines(I)._ProductCode
                            .Description = typSalesOrder.SalesOrderLines(I)._ProductDesc & " (" & typSalesOrder.SalesOrderLines(I)._ProductUOMCode & ")"
                            .ProductID = typSalesOrder.SalesOrderLines(I).ProductID
                            If bUseShippedQty = True Then
                                .Items = typSalesOrder.SalesOrderLines(I).QtyShipped
                            Else
                                .Items = typSalesOrder.SalesOrderLines(I).QtyOrdered
                            End If

                            ' A line freight type of zero inherits the header's freight type. A
                            ' non-zero one also overwrites the freight type of that bulk
                            ' consignment's header.
                            If typSalesOrder.SalesOrderLines(I)._FreightTypeID = 0 Then
                                .FreightTypeID = typNewConsignment.FreightTypeID
                            Else
                                .FreightTypeID = typSalesOrder.SalesOrderLines(I)._FreightTypeID
                                typNewConsignment.FreightTypeID = typSalesOrder.SalesOrderLines(I)._FreightTypeID
                            End If

                            typNewConsignment.ConsignmentLines(0) = typConsignmentLine
                        End With
                        'Insert into Database.
                        bOK = clsConsignment.InsertConsignment(typNewConsignment, typConnection, True, False, False, "", 0)

                        ' A failed insert exits with an empty result, and the numbers already
                        ' collected are not returned.
                        If bOK = False Then
                            Exit Try
                        End If

                        ' Adds the separator only after an earlier number. Non-bulk C1 followed by
                        ' bulk C2 and C3 gives "C1, C2, C3"; with no non-bulk lines the list
                        ' starts at C2.
                        If sCons_Numb <> "" Then sCons_Numb &= ", "

                        'Link the Sales Order Lines to the Consignment
                        'Handle the Logistics Items.
                        bOK = UpdateSalesOrderConsignmentReference(sCons_Numb, typNewConsignment.ID, arlSalesOrderLines, typConnection, True)
                        ' A failed link also exits with an empty result.
                        If bOK = False Then
                            Exit Try
                        End If

                        arlSalesOrderLines.Clear()
                        ' The new number is appended after the link call, so the string passed to
                        ' that call ends with the separator.
                        sCons_Numb &= typNewConsignment.Consignment_Number

                    End If

                End With
            Next

            ' Reached only when every insert and link succeeded.
            Return sCons_Numb

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sMsg
    End Function

    ''' <summary>
    ''' Fills the consignment's line array from the qualifying sales order lines, with weight and
    ''' cubic volume taken from each line's product unit of measure. It returns True even when no
    ''' line qualifies, and False only on an exception.
    ''' </summary>
    Private Shared Function PopulateConsignmentLines(ByVal typConsignment As cls_TMS_Consignment _
                                                    , ByVal typSalesOrder As cls_SalesOrder _
                                                    , ByVal bUseShippedQty As Boolean _
                                                    , ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim iCount As Integer
            Dim typConsignmentLine As cls_TMS_ConsignmentLine
            Dim typProdAltUOM As New cls_ProdAltUOM

            iCount = 0
            For I As Integer = 0 To typSalesOrder.SalesOrderLines.Count - 1

                With typSalesOrder.SalesOrderLines(I)

                    ' A line is copied only if its chosen quantity is positive, it has no
                    ' promotion price and it is not a sundry item. The shipped quantity is used
                    ' when bUseShippedQty is True, otherwise the ordered quantity.
                    If ((bUseShippedQty = True AndAlso .QtyShipped > 0) _
                        OrElse (bUseShippedQty = False AndAlso .QtyOrdered > 0)) _
                        AndAlso .PromotionPriceID = 0 _
                        AndAlso ._SundryItem = YesNoType.No Then

                        ' The array grows one slot at a time, so its final length equals the
                        ' number of copied lines.
                        ReDim Preserve typConsignment.ConsignmentLines(iCount)
                        ' The unit of measure is fetched only when it differs from the one loaded
                        ' for the previous copied line. Consecutive lines with the same unit share
                        ' one lookup.
                        If typSalesOrder.SalesOrderLines(I).ProductUOMID <> typProdAltUOM.ID Then
                            typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typSalesOrder.SalesOrderLines(I).ProductUOMID, typConnection)
                        End If

                        typConsignmentLine = New cls_TMS_ConsignmentLine
                        With typConsignmentLine
                            ' Line numbers follow iCount, not the sales order line position. If
                            ' the second of three lines is skipped, the consignment lines are
                            ' numbered 1 and 2.
                            .LineNumber = iCount + 1
                            .Reference = typSalesOrder.SalesOrderLines(I)._ProductCode
                            ' The description here is the product description alone, while the
                            ' split and update paths append the unit code in brackets.
                            .Description = typSalesOrder.SalesOrderLines(I)._ProductDesc
                            .ProductID = typSalesOrder.SalesOrderLines(I).ProductID
                            .CommodityID = typProdAltUOM.CommodityID
                            .ProdAltUOMID = typProdAltUOM.ID
                            .UOMID = typProdAltUOM.UOMID

                            If bUseShippedQty = True Then
                                .Items = typSalesOrder.SalesOrderLines(I).QtyShipped
                                ' Weight and volume scale with the quantity: 5 units at a unit
                                ' weight of 2.5 give a weight of 12.5.
                                .Weight = typSalesOrder.SalesOrderLines(I).QtyShipped * typProdAltUOM.Weight
                                .Cubic = typSalesOrder.SalesOrderLines(I).QtyShipped * typProdAltUOM.Volume
                            Else
                                .Items = typSalesOrder.SalesOrderLines(I).QtyOrdered
                                .Weight = typSalesOrder.SalesOrderLines(I).QtyOrdered * typProdAltUOM.Weight
                                .Cubic = typSalesOrder.SalesOrderLines(I).QtyOrdered * typProdAltUOM.Volume
                            End If

                            ' Every line takes the header's freight type; product types are not
                            ' consulted on this path.
                            .FreightTypeID = typConsignment.FreightTypeID

                            'Insert to Array.
                            typConsignment.ConsignmentLines(iCount) = typConsignmentLine
                            iCount += 1
                        End With
                    End If
                End With
            Next
            ' The consignment is only filled in memory here. Inserting it is left to the caller.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False

    End Function


    ''' <summary>
    ''' This function will update a consignment that is associated to a sales order
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateConsignment(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        ' Uses the consignment of the first order line only and assumes all qualifying lines
        ' belong to it.
        Try
            Dim typConsignment As cls_TMS_Consignment
            Dim iCount As Integer
            Dim typConsignmentLine As cls_TMS_ConsignmentLine
            Dim typProdAltUOM As New cls_ProdAltUOM
            Dim bShippedQty As Boolean ' indicates whether we will work off of the Qty or QtyShipped figures

            ' The consignment's stored lines are loaded so they can be overwritten in place below.
            typConsignment = clsConsignment.GetConsignment(typSalesOrder.SalesOrderLines(0).ConsignmentID, typConnection, False)
            typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typConsignment.ID, typConnection, clsConsignmentLine.EnumConsignmentLineTable.ConsignmentLine, False)

            'enums - Entered/Future = 1, Back Order = 2, Entered/Waiting = 3, Part Picked/Shippped = 4, Part Received = 5, Fully Delivered  = 6
            Select Case CType(clsParamVar.GetEnum(typConnection, "SALES_ORDER_PHYSICAL_STATUS", typSalesOrder.OperationalStatusID, ManageParameters.ReturnTypes.NumField1, False), eSalesOrdPhysicalStatus)
                ' The order's physical status decides which quantity is used. A status not listed
                ' in these cases leaves bShippedQty at its default, False, so ordered quantities
                ' are used.
                Case eSalesOrdPhysicalStatus.Entered, eSalesOrdPhysicalStatus.Confirmed 'if the "physical" status is equal to 1 or 2
                    bShippedQty = False
                Case eSalesOrdPhysicalStatus.PickJobGenerated, eSalesOrdPhysicalStatus.PartPicked, eSalesOrdPhysicalStatus.Picked ' 3, 4, or 5
                    bShippedQty = True
                Case eSalesOrdPhysicalStatus.Despatched ' 6
                    bShippedQty = True
            End Select

            ' Only the receiver details are refreshed from the order. Sender, zone and dates are
            ' left unchanged.
            With typConsignment
                .ReceiverID = typSalesOrder.DestinationID
                .ReceiverAddressID = typSalesOrder.DestinationAddressID
                .ReceiverManAddress = typSalesOrder.DestinationManAddress
                .ReceiverAddress = typSalesOrder.DestinationAddress
                .ReceiverName = typSalesOrder.DestinationName
                .ReceiverContactName = typSalesOrder.DestinationContactName
                .ReceiverTelephoneNo = typSalesOrder.DestinationTelephoneNo

                ' Populate Consignment Lines.
                iCount = 0

                ' Qualifying lines use the same filter as PopulateConsignmentLines, but the
                ' results are mapped onto existing consignment lines in order.
                For I As Integer = 0 To typSalesOrder.SalesOrderLines.Count - 1

                    With typSalesOrder.SalesOrderLines(I)

                        'Determine if there are "Shipped" lines to provide, or "Ordered" lines with which to work
                        If ((bShippedQty = True AndAlso .QtyShipped > 0) _
                            OrElse (bShippedQty = False AndAlso .QtyOrdered > 0)) _
                            AndAlso .PromotionPriceID = 0 AndAlso ._SundryItem = YesNoType.No Then

                            'if we have a different product alt uom, retrieve it from the DB, since this is OK for Logistics
                            'Lines must be distinct
                            If typSalesOrder.SalesOrderLines(I).ProductUOMID <> typProdAltUOM.ID Then
                                typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typSalesOrder.SalesOrderLines(I).ProductUOMID, typConnection)
                            End If

                            'populate the consignment lines
                            'iCount = based on the ConsignmentLine array length.
                            'while the iCount is less than the consignmentline array in this consignment, 
                            'retrieve the typConsignmentLine ELSE
                            'instantiate a new consignmentLine and Set its line number

                            If iCount < typConsignment.ConsignmentLines.Length Then
                                ' Existing line objects are reused by position and keep their IDs
                                ' and line numbers, so the update modifies those rows rather than
                                ' adding new ones.
                                typConsignmentLine = typConsignment.ConsignmentLines(iCount)
                            Else
                                ' Lines past the end of the stored array are new objects numbered
                                ' from iCount + 1.
                                typConsignmentLine = New cls_TMS_ConsignmentLine
                                typConsignmentLine.LineNumber = CStr(iCount + 1)
                            End If

                            With typConsignmentLine
                                .Reference = typSalesOrder.SalesOrderLines(I)._ProductCode
                                .Description = typSalesOrder.SalesOrderLines(I)._ProductDesc & " (" & typSalesOrder.SalesOrderLines(I)._ProductUOMCode & ")"
                                .ProductID = typSalesOrder.SalesOrderLines(I).ProductID

                                If bShippedQty = True Then
                                    .Items = typSalesOrder.SalesOrderLines(I).QtyShipped
                                    .Weight = typSalesOrder.SalesOrderLines(I).QtyShipped * typProdAltUOM.Weight
                                    .Cubic = typSalesOrder.SalesOrderLines(I).QtyShipped * typProdAltUOM.Volume
                                Else
                                    .Items = typSalesOrder.SalesOrderLines(I).QtyOrdered
                                    .Weight = typSalesOrder.SalesOrderLines(I).QtyOrdered * typProdAltUOM.Weight
                                    .Cubic = typSalesOrder.SalesOrderLines(I).QtyOrdered * typProdAltUOM.Volume
                                End If

                                ' Every rewritten line takes the header's freight type.
                                .FreightTypeID = typConsignment.FreightTypeID

                                'Insert to Array.
                                If iCount < typConsignment.ConsignmentLines.Length Then
                                    ' A reused line is written back to its own slot.
                                    typConsignment.ConsignmentLines(iCount) = typConsignmentLine
                                Else
                                    'resize the consignment lines array by 1 and set the most recent entry to be equal to the consignment line
                                    ReDim Preserve typConsignment.ConsignmentLines(typConsignment.ConsignmentLines.Length)
                                    ' A new line is written into the slot just added by ReDim
                                    ' Preserve, which grows the array by one.
                                    typConsignment.ConsignmentLines(iCount) = typConsignmentLine
                                End If

                                iCount += 1
                            End With
                        End If
                    End With
                Next

                ' At this point, if iCount, the count for the SalesOrderLines, is greater than zero, we will iterate from one less
                ' until the size of the Consignment lines array, less one, adding entries to the array of Deleted
                ' Lines until we get to the amount in the array
                If iCount > 0 Then
                    ' iLines records the last index to keep before iCount is reused as the loop
                    ' variable.
                    Dim iLines As Integer
                    iLines = iCount - 1

                    ' Stored lines beyond the qualifying count are queued for deletion. With 5
                    ' stored lines and 3 qualifying, iCount is 3, the IDs at indexes 3 and 4 are
                    ' queued and the array is cut to indexes 0 to 2. If no line qualifies (iCount
                    ' = 0), this block is skipped and every stored line is kept.
                    For iCount = iCount To .ConsignmentLines.Length - 1
                        ' DeletedLines grows by one slot for each surplus line, which receives
                        ' that line's ID.
                        ReDim Preserve .DeletedLines(.DeletedLines.Length)
                        .DeletedLines(.DeletedLines.Length - 1) = .ConsignmentLines(iCount).ID
                    Next

                    ' The array is trimmed only when deletions are queued, so a consignment with
                    ' exactly matching lines keeps its size.
                    If .DeletedLines.Length > 0 Then
                        'the consignment lines array will be sized to the ilines
                        ReDim Preserve .ConsignmentLines(iLines)
                    End If

                End If
            End With

            ' The consignment, its rewritten lines and the queued deletions are all passed to
            ' UpdateConsignment, and its result becomes the result here.
            Return clsConsignment.UpdateConsignment(typConsignment, typConnection, True, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Update Sales Order Line with the Consignment No value and update the Sales Order Consignment reference.
    ''' </summary>
    ''' <param name="sConsignmentReference">Consignment Number.</param>
    ''' <param name="lConsignmentID">Consignment ID.</param>
    ''' <param name="lstOrderLines">Sales Order Lines.</param>
    ''' <param name="typConnection">COnnection.</param>
    ''' <param name="bWithinTxn">True if using an Outer Transaction.</param>
    ''' <returns>True if successful.</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateSalesOrderConsignmentReference(ByVal sConsignmentReference As String _
                                             , ByVal lConsignmentID As Long _
                                             , ByVal lstOrderLines As System.Collections.Generic.List(Of cls_SalesOrderLine) _
                                             , ByVal typConnection As clsConnectionVars _
                                             , Optional ByVal bWithinTxn As Boolean = False) As Boolean

        ' Set only after this method opens its own transaction, so the Catch block never rolls
        ' back the caller's transaction.
        Dim bTxnStarted As Boolean = False
        Try
            Dim bOK As Boolean = False
            Dim sConsignmentNos As String = ""
            Dim bok2 As Boolean = True

            ' If the transaction cannot be started, Exit Try skips to the end with no Return, so
            ' the function returns Boolean's default, False.
            If bWithinTxn = False Then 'Start Transaction
                bok2 = typConnection.dbcConnector.BeginTransaction()
                If bok2 = False Then Exit Try
                bTxnStarted = True
            End If


            sConsignmentNos &= " UPDATE SalesOrderLine SET ConsignmentID = " & CStr(lConsignmentID)
            sConsignmentNos &= " WHERE ID IN( "

            ' Commas go between IDs only. The list must not be empty, because the sales order ID
            ' is taken from the first entry below.
            For I As Integer = 0 To lstOrderLines.Count - 1

                If I > 0 Then sConsignmentNos &= ", "
                sConsignmentNos &= CStr(lstOrderLines(I).ID)
            Next

            sConsignmentNos &= ") " & vbNewLine


            'Update the SalesOrder To indicate which Consignments Have been created.
            ''FIND THE CONSIGNMENTS CREATED AGAINST THIS SALES ORDER.
            ''update the Sales Order Consignment References
            sConsignmentNos &= " UPDATE SalesOrder "
            ' The order's reference text is rebuilt by the database function from the order's ID,
            ' so it reflects every consignment linked so far, not just this one. With an empty
            ' list, the index 0 access throws, the error is reported and False is returned.
            sConsignmentNos &= " SET ConsignmentReference = dbo.ConcatSalesOrderCons(" & CStr(lstOrderLines(0).SalesOrderID) & ")"
            sConsignmentNos &= " WHERE ID = " & CStr(lstOrderLines(0).SalesOrderID) & vbNewLine


            ' Both updates run as a single batch within the current transaction, whether it was
            ' opened here or by the caller.
            bok2 = typConnection.dbcConnector.ExecTransaction(sConsignmentNos)

            ' With an outer transaction, the commit or rollback is left to the caller and only the
            ' batch result is returned.
            If bWithinTxn = False Then
                'Commit Transaction
                If bok2 Then bok2 = typConnection.dbcConnector.CommitTransaction()
                If bok2 = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            ' On the outer-transaction path, this is the result of the batch alone.
            bOK = bok2
            Return bOK
        Catch ex As Exception
            ' Exceptions roll back only a transaction opened here, are reported, and then reach
            ' the end of the function, which returns False.
            If bTxnStarted Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region 'DEBTOR CONSIGNMENT

End Class
