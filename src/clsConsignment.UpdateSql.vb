' Builds, without running it, the text of one T-SQL UPDATE that writes every listed column of a
' TMS_Consignment row from a cls_TMS_Consignment object, matching the row by its ID. Text columns
' go through the connection's Str2SQL helper and dates through Date2SQL. Flags go through CInt,
' and other values are joined in as their string form. If any step throws, the text is replaced by
' a call to LogCriticalError and the exception goes to the connection's handler, so the caller
' gets a logging statement back instead of a partial update.
Imports AdvancedSearch
Imports ICS_Security
Imports ICS_Security.ModConstants
Imports AdvancedTextBox
Imports ICSGrid.clsICSGrid
Imports DBConnector
Imports CentralHandlerLibrary
Imports System.Data.SqlClient
Imports ICS_Enums
Imports CustomStruc

Partial Public Class clsConsignment
    Implements iGetDetails

#Region ".. SQL Builders .."


    ''' <summary>
    ''' typConnection supplies both the quoting helpers (dbcConnector) and the error handler
    ''' (chlHandler). Every column is assigned, so the object must carry the full current row: any
    ''' property left at its default overwrites the stored value.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Consignment(ByVal typTMS_Consignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            ' If typTMS_Consignment is Nothing, the first member access in this block throws a
            ' NullReferenceException, which the Catch turns into the logging statement.
            With typTMS_Consignment
                ' Each fragment starts or ends with a space or a comma so that joined pieces stay
                ' separate tokens, giving one SET list that is closed by the WHERE clause.
                strSQL = " UPDATE [TMS_Consignment] "
                strSQL &= " SET "
                ' Every text column is passed through Str2SQL, so quoting follows the connector's
                ' rules rather than being written out by hand here.
                strSQL &= " [Consignment_Reference] = " & typConnection.dbcConnector.Str2SQL(.Consignment_Reference)
                ' Date2SQL renders each value as the connector's SQL date literal; the pickup and
                ' delivery time-from and time-to columns use the same helper as the plain dates.
                strSQL &= ", [Consignment_Date] = " & typConnection.dbcConnector.Date2SQL(.Consignment_Date)
                ' IDs and amounts are appended unquoted as their string form, e.g. a DebtorID of
                ' 42 yields ", [DebtorID] = 42".
                strSQL &= ", [DebtorID] = " & .DebtorID
                strSQL &= ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                strSQL &= ", [SenderID] = " & .SenderID
                strSQL &= ", [SenderAddressID] = " & .SenderAddressID
                strSQL &= ", [SenderManAddress] = " & .SenderManAddress
                strSQL &= ", [SenderName] = " & typConnection.dbcConnector.Str2SQL(.SenderName)
                strSQL &= ", [SenderContactName] = " & typConnection.dbcConnector.Str2SQL(.SenderContactName)
                strSQL &= ", [SenderTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.SenderTelephoneNo)
                strSQL &= ", [SenderAreaID] = " & .SenderAreaID
                strSQL &= ", [PickupFlag] = " & .PickupFlag
                strSQL &= ", [PickupDate] = " & typConnection.dbcConnector.Date2SQL(.PickupDate)
                strSQL &= ", [PickupTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.PickupTimeFrom)
                strSQL &= ", [PickupTimeTo] = " & typConnection.dbcConnector.Date2SQL(.PickupTimeTo)
                strSQL &= ", [ReceiverID] = " & .ReceiverID
                strSQL &= ", [ReceiverAddressID] = " & .ReceiverAddressID
                strSQL &= ", [ReceiverManAddress] = " & .ReceiverManAddress
                strSQL &= ", [ReceiverName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                strSQL &= ", [ReceiverContactName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverContactName)
                strSQL &= ", [ReceiverTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephoneNo)
                strSQL &= ", [ReceiverAreaID] = " & .ReceiverAreaID
                strSQL &= ", [DeliveryFlag] = " & .DeliveryFlag
                strSQL &= ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                strSQL &= ", [DeliveryTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
                strSQL &= ", [DeliveryTimeTo] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
                strSQL &= ", [ActualDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryDate)
                strSQL &= ", [ActualDeliveryTime] = " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryTime)
                strSQL &= ", [FinancialStatusID] = " & .FinancialStatusID
                strSQL &= ", [PhysicalStatusID] = " & .PhysicalStatusID
                strSQL &= ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)
                strSQL &= ", [FreightTypeID] = " & .FreightTypeID
                strSQL &= ", [SalesmanID] = " & .SalesmanID
                strSQL &= ", [PrintedFlag] = " & .PrintedFlag
                strSQL &= ", [PODRequiredFlag] = " & .PODRequiredFlag
                strSQL &= ", [TransportModeID] = " & .TransportModeID
                strSQL &= ", [ChargeZoneID] = " & .ChargeZoneID
                strSQL &= ", [DGClassID] = " & .DGClassID
                strSQL &= ", [DGSubClassID] = " & .DGSubClassID
                strSQL &= ", [DGUNIDNumber] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                strSQL &= ", [DGShippingDesc] = " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                strSQL &= ", [DGPAckGroupID] = " & .DGPackGroupID
                strSQL &= ", [EnteredByID] = " & .EnteredByID
                strSQL &= ", [SubTotal] = " & .SubTotal
                strSQL &= ", [OrgSubTotal] = " & .OrgSubTotal
                ' CInt turns the flag into an integer literal; for a Boolean, VB gives -1 for True
                ' and 0 for False, so the column receives -1 rather than 1.
                strSQL &= ", [OverrideSubTotal] = " & CInt(.OverrideSubTotal)
                strSQL &= ", [ExtraCharges] = " & .ExtraCharges
                strSQL &= ", [Tax] = " & .Tax
                strSQL &= ", [Total] = " & .Total
                strSQL &= ", [Note] = " & typConnection.dbcConnector.Str2SQL(.Note)
                strSQL &= ", [Forwarding_PreforwarderID] = " & .Forwarding_PreforwarderID
                strSQL &= ", [Forwarding_OnforwarderID] = " & .Forwarding_OnforwarderID
                strSQL &= ", [Forwarding_PreforwardingReference] = " & typConnection.dbcConnector.Str2SQL(.Forwarding_PreforwardingReference)
                strSQL &= ", [Forwarding_OnforwardingReference] = " & typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)
                strSQL &= ", [PricingDetail] = " & typConnection.dbcConnector.Str2SQL(.PricingDetail)
                strSQL &= ", [InsurerOfGoods] = " & typConnection.dbcConnector.Str2SQL(.InsurerOfGoods)
                strSQL &= ", [InsuredValue] = " & .InsuredValue
                ' The timestamp comes from the database server's clock via GetDate(), not from the
                ' object, so it reflects when the statement actually runs.
                strSQL &= ", [LastUpdated] = GetDate() "
                strSQL &= ", [LastUserID] = " & .LastUserID
                strSQL &= ", [AutoPickup] = " & .AutoPickup
                strSQL &= ", [AutoDelivery] = " & .AutoDelivery
                strSQL &= ", [CubicWeight] = " & .CubicWeight
                strSQL &= ", [ChargeWeight] = " & .ChargeWeight
                strSQL &= ", [CubicOnForwardWeight] = " & .CubicOnForwardWeight
                strSQL &= ", [ChargeOnForwardWeight] = " & .ChargeOnForwardWeight
                strSQL &= ", [CustomerManAddress] = " & .CustomerManAddress
                strSQL &= ", [CustomerAddress] = " & typConnection.dbcConnector.Str2SQL(.CustomerAddress)
                strSQL &= ", [CustomerContactName] = " & typConnection.dbcConnector.Str2SQL(.CustomerContactName)
                strSQL &= ", [CustomerName] = " & typConnection.dbcConnector.Str2SQL(.CustomerName)
                strSQL &= ", [CNQuoteID] = " & .CNQuoteID
                strSQL &= ", [CustomerOrderID] = " & .CustomerOrderID
                strSQL &= ", [ConsignImported] = " & .ConsignImported
                strSQL &= ", [WebUserID] = " & .WebUserID
                ' ContainerID and SealNo are read through the underscore-prefixed members
                ' _ContainerID and _SealNo rather than through property names like the other
                ' columns.
                strSQL &= ", [ContainerID] = " & ._ContainerID
                strSQL &= ", [SealNo] = " & typConnection.dbcConnector.Str2SQL(._SealNo)

                ' PrintCount and PrintDate are written as the object holds them; this method does
                ' not increment the count or stamp the date.
                strSQL &= ", [PrintCount] = " & .PrintCount
                strSQL &= ", [PrintDate] = " & typConnection.dbcConnector.Date2SQL(.PrintDate)

                ' ToString converts the description member to text before quoting; if that member
                ' is Nothing, the call throws and the whole result becomes the logging statement.
                strSQL &= ", [ExtraChargeCalcDescription] = " & typConnection.dbcConnector.Str2SQL(.ExtraChargeCalcDescription.ToString)
                strSQL &= ", [ExtraChargesPricedOK] = " & CInt(.ExtraChargesPricedOK)

                strSQL &= ", [ConsignmentCalcDescription] = " & typConnection.dbcConnector.Str2SQL(.ConsignmentCalcDescription.ToString)
                strSQL &= ", [PricedOK] = " & CInt(.PricedOK)
                strSQL &= ", [BookInFlag] = " & CInt(.BookInFlag)
                strSQL &= ", [ZeroCostConsignment] = " & CInt(.ZeroCostConsignment)

                strSQL &= ", [IsConsolidatedChild] = " & CInt(.IsConsolidatedChild)
                strSQL &= ", [IsConsolidatedParent] = " & CInt(.IsConsolidatedParent)
                strSQL &= ", [ConsolidatedParentID] = " & .ConsolidatedParentID

                strSQL &= ", [CategoryID] = " & .CategoryID
                strSQL &= ", [IsDamaged] = " & CInt(.IsDamaged)   '2193
                strSQL &= ", [IsShort] = " & CInt(.IsShort)
                strSQL &= ", [IsLate] = " & CInt(.IsLate)
                strSQL &= ", [ReturnRequestID] = " & .ReturnRequestID
                strSQL &= ", [SubcontractorID] = " & .SubcontractorID
                strSQL &= ", [IsSpecialRequirements] = " & CInt(.IsSpecialRequirements)
                strSQL &= ", [PickupDepotID] = " & .PickupDepotID
                strSQL &= ", [DeliveryDepotID] = " & .DeliveryDepotID
                strSQL &= ", [Job_Reference] = " & typConnection.dbcConnector.Str2SQL(.Job_Reference)
                strSQL &= ", [StockOrderID] = " & .StockOrderID
                strSQL &= ", [ChargeTypeID] = " & .ChargeTypeID
                strSQL &= ", [EDIResponseRequired] = " & CInt(.EDIResponseRequired)
                strSQL &= ", [TransitDays] = " & .TransitDays
                strSQL &= ", [IsOversizeLoad] = " & CInt(.IsOversizeLoad)
                strSQL &= ", [AssignedToID] = " & .AssignedToID

                strSQL &= ", [IsHandUnload] = " & CInt(.IsHandUnload)
                strSQL &= ", [IsTailLift] = " & CInt(.IsTailLift)
                '2304
                strSQL &= ", [IsPhoneCall] = " & CInt(.IsPhoneCall)
                '2333
                strSQL &= ", [IsChepTransfer] = " & CInt(.IsChepTransfer)
                '2323
                strSQL &= ", [IsTimeslot] = " & CInt(.IsTimeslot)

                '2443
                strSQL &= ", [IsPickupBooking] = " & CInt(.IsPickupBooking)

                strSQL &= ", [LoadInterfaced] = " & CInt(.LoadInterfaced)
                strSQL &= ", [LoadInterfacedDate] = " & typConnection.dbcConnector.Date2SQL(.LoadInterfacedDate)
                strSQL &= ", [PalletPickUpForConsignmentID] = " & .PalletPickUpForConsignmentID
                '2422
                strSQL &= ", [RequiresPreDelivery] = " & CInt(.RequiresPreDelivery)
                '2422
                strSQL &= ", [DirectDeliveryFlag] = " & CInt(.DirectDeliveryFlag)
                '2422
                strSQL &= ", [TotalCost] = " & .TotalCost


                '2495
                strSQL &= ", [ConsignmentPickupOptionID] = " & .ConsignmentPickupOptionID


                ' ActualPickupDate and the totals are copied as stored on the object; nothing here
                ' recomputes TotalWeight, TotalItems or TotalCostWeight from other data.
                strSQL &= ", [ActualPickupDate] = " & typConnection.dbcConnector.Date2SQL(.ActualPickupDate)
                strSQL &= ", [TotalWeight] = " & .TotalWeight
                strSQL &= ", [TotalItems] = " & .TotalItems
                strSQL &= ", [TotalCostWeight] = " & .TotalCostWeight


                '2503
                strSQL &= ", [ContainerPickupSenderID] = " & CStr(.ContainerPickupSenderID)
                ' The vbCrLf only inserts a line break into the statement text; SQL treats it as
                ' whitespace, so the comma-led fragment that follows still parses.
                strSQL &= ", [ContainerPickupDirectFlag] = " & CInt(.ContainerPickupDirectFlag) & vbCrLf
                ' CStr produces the same text that the implicit conversion in & would.
                strSQL &= ", [ContainerDropOffReceiverID] = " & CStr(.ContainerDropOffReceiverID)
                strSQL &= ", [ContainerDropOffDirectFlag] = " & CInt(.ContainerDropOffDirectFlag) & vbCrLf

                '2502
                strSQL &= ", [SenderResidentialFlag] = " & CInt(.SenderResidentialFlag)
                strSQL &= ", [ReceiverResidentialFlag] = " & CInt(.ReceiverResidentialFlag)


                ' Only the row whose ID equals the object's ID is changed; an ID with no matching
                ' row makes the UPDATE affect zero rows without raising an error.
                strSQL &= " WHERE [ID] = " & CStr(.ID)
            End With


        Catch ex As Exception
            ' Any partly built text is discarded and replaced by EXEC LogCriticalError
            ' 'GetSQL_Update_TMS_Consignment', with the name taken from reflection, so the caller
            ' never receives a truncated UPDATE.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            ' The exception is reported through the connection's handler with a critical message
            ' style and is not rethrown, so callers learn of the failure only through the handler
            ' and the returned text.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Only text is returned; executing it and checking the rows affected are left to the
        ' caller.
        Return strSQL
    End Function

#End Region

End Class
