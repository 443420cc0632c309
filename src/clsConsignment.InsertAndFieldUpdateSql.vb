' Builds SQL text for the TMS_Consignment table but never runs it: one long INSERT that copies a
' cls_TMS_Consignment object into every listed column, plus short UPDATE statements that change
' one consignment row by ID. Each function is Shared and keeps no state of its own. Each one uses
' the passed clsConnectionVars in two ways: its dbcConnector turns strings and dates into SQL text
' through Str2SQL and Date2SQL, and its chlHandler reports exceptions. Every function follows the
' same pattern: build the text in a Try, and on any exception replace it with an EXEC
' LogCriticalError call that names the method. The caller then runs whichever text comes back.
Imports DBConnector
Imports DBConnector.DBConnector


Partial Public Class clsConsignment
	Implements AdvancedTextBox.iGetDetails


#Region " Consignment Interface COM Objects Functions "
	''--
	'' Purpose				: Returns TMS_Consignment SQL for COM Interface
	'' Inputs				 : Connection Object, Consignment Object
	'' Date Of Creation		: 10/01/2006
	'' Last Modification	: 16/03/2020
	''	Last Modification	: 16/03/2020 - Log ID 834 - Included new field ReceiverResidentailFlag 
	''--
	Public Overloads Shared Function GetSQL_Insert_TMS_Consignment(ByVal typTMS_Consignment As cls_TMS_Consignment _
																, ByVal typConnection As clsConnectionVars _
																, Optional ByVal sConsignmentNoSQL As String = "") As String

		' Holds either the finished INSERT or, after an exception, only the error-logging
		' statement. A partly built INSERT is never returned.
		Dim sReturnSQL As String = ""

		'Initialise SQL variables
		Try
			' Inside this With block every leading-dot member reads from typTMS_Consignment. The
			' column list below and the VALUES list further down must keep the same count and
			' order. If a column is added or moved without its matching value at the same
			' position, the INSERT fails on a count mismatch or puts values into the wrong
			' columns.
			With typTMS_Consignment

				'start building SQL
				'----------------------------------------------------------------------------------------------
				sReturnSQL = " INSERT INTO [TMS_Consignment] "
				' Columns are bracketed, so names that clash with SQL keywords still parse. Each
				' column after the first is added with a leading comma, which keeps the list valid
				' when a line is added at the end.
				sReturnSQL = sReturnSQL & " ( "
				sReturnSQL = sReturnSQL & "  [Consignment_Number] "
				sReturnSQL = sReturnSQL & ", [Consignment_Reference] "
				sReturnSQL = sReturnSQL & ", [Consignment_Date] "
				sReturnSQL = sReturnSQL & ", [DebtorID] "
				sReturnSQL = sReturnSQL & ", [CustomerReference] "
				sReturnSQL = sReturnSQL & ", [SenderID] "
				sReturnSQL = sReturnSQL & ", [SenderAddressID] "
				sReturnSQL = sReturnSQL & ", [SenderManAddress] "
				sReturnSQL = sReturnSQL & ", [SenderName] "
				sReturnSQL = sReturnSQL & ", [SenderContactName] "
				sReturnSQL = sReturnSQL & ", [SenderTelephoneNo] "
				sReturnSQL = sReturnSQL & ", [SenderAreaID] "
				sReturnSQL = sReturnSQL & ", [PickupFlag] "
				sReturnSQL = sReturnSQL & ", [PickupDate] "
				sReturnSQL = sReturnSQL & ", [PickupTimeFrom] "
				sReturnSQL = sReturnSQL & ", [PickupTimeTo] "
				sReturnSQL = sReturnSQL & ", [ReceiverID] "
				sReturnSQL = sReturnSQL & ", [ReceiverAddressID] "
				sReturnSQL = sReturnSQL & ", [ReceiverManAddress] "
				sReturnSQL = sReturnSQL & ", [ReceiverName] "
				sReturnSQL = sReturnSQL & ", [ReceiverContactName] "
				sReturnSQL = sReturnSQL & ", [ReceiverTelephoneNo] "
				sReturnSQL = sReturnSQL & ", [ReceiverAreaID] "
				sReturnSQL = sReturnSQL & ", [DeliveryFlag] "
				sReturnSQL = sReturnSQL & ", [DeliveryDate] "
				sReturnSQL = sReturnSQL & ", [DeliveryTimeFrom] "
				sReturnSQL = sReturnSQL & ", [DeliveryTimeTo] "
				sReturnSQL = sReturnSQL & ", [ActualDeliveryDate] "
				sReturnSQL = sReturnSQL & ", [ActualDeliveryTime] "
				sReturnSQL = sReturnSQL & ", [FinancialStatusID] "
				sReturnSQL = sReturnSQL & ", [PhysicalStatusID] "
				sReturnSQL = sReturnSQL & ", [Instructions] "
				sReturnSQL = sReturnSQL & ", [FreightTypeID] "
				sReturnSQL = sReturnSQL & ", [SalesmanID] "
				sReturnSQL = sReturnSQL & ", [PrintedFlag] "
				sReturnSQL = sReturnSQL & ", [PODRequiredFlag] "
				sReturnSQL = sReturnSQL & ", [TransportModeID] "
				sReturnSQL = sReturnSQL & ", [ChargeZoneID] "
				sReturnSQL = sReturnSQL & ", [DGClassID] "
				sReturnSQL = sReturnSQL & ", [DGSubClassID] "
				sReturnSQL = sReturnSQL & ", [DGUNIDNumber] "
				sReturnSQL = sReturnSQL & ", [DGShippingDesc] "
				sReturnSQL = sReturnSQL & ", [DGPAckGroupID] "
				sReturnSQL = sReturnSQL & ", [EnteredByID] "
				sReturnSQL = sReturnSQL & ", [SubTotal] "
				sReturnSQL = sReturnSQL & ", [OrgSubTotal] "
				sReturnSQL = sReturnSQL & ", [OverrideSubTotal] "
				sReturnSQL = sReturnSQL & ", [ExtraCharges] "
				sReturnSQL = sReturnSQL & ", [Tax] "
				sReturnSQL = sReturnSQL & ", [Total] "
				sReturnSQL = sReturnSQL & ", [Note] "
				sReturnSQL = sReturnSQL & ", [Forwarding_PreforwarderID] "
				sReturnSQL = sReturnSQL & ", [Forwarding_OnforwarderID] "
				sReturnSQL = sReturnSQL & ", [Forwarding_PreforwardingReference] "
				sReturnSQL = sReturnSQL & ", [Forwarding_OnforwardingReference] "
				sReturnSQL = sReturnSQL & ", [PricingDetail] "
				sReturnSQL = sReturnSQL & ", [InsurerOfGoods] "
				sReturnSQL = sReturnSQL & ", [InsuredValue] "
				sReturnSQL = sReturnSQL & ", [LastUpdated] "
				sReturnSQL = sReturnSQL & ", [LastUserID] "
				sReturnSQL = sReturnSQL & ", [DateEntered] "
				sReturnSQL = sReturnSQL & ", [AutoPickup] "
				sReturnSQL = sReturnSQL & ", [AutoDelivery] "
				sReturnSQL = sReturnSQL & ", [CubicWeight] "
				sReturnSQL = sReturnSQL & ", [ChargeWeight] "
				sReturnSQL = sReturnSQL & ", [CubicOnForwardWeight] "
				sReturnSQL = sReturnSQL & ", [ChargeOnForwardWeight] "
				sReturnSQL = sReturnSQL & ", [CustomerManAddress] "
				sReturnSQL = sReturnSQL & ", [CustomerAddress] "
				sReturnSQL = sReturnSQL & ", [CustomerContactName] "
				sReturnSQL = sReturnSQL & ", [CustomerName] "
				sReturnSQL = sReturnSQL & ", [CNQuoteID] "
				sReturnSQL = sReturnSQL & ", [CustomerOrderID] "
				sReturnSQL = sReturnSQL & ", [ConsignImported] "
				sReturnSQL = sReturnSQL & ", [WebUserID] "
				sReturnSQL = sReturnSQL & ", [ContainerID] "
				sReturnSQL = sReturnSQL & ", [SealNo] "
				sReturnSQL = sReturnSQL & ", [PrintDate] "
				sReturnSQL = sReturnSQL & ", [PrintCount] "
				sReturnSQL = sReturnSQL & ", [ExtraChargeCalcDescription] "
				sReturnSQL = sReturnSQL & ", [ExtraChargesPricedOK] "
				sReturnSQL = sReturnSQL & ", [ConsignmentCalcDescription] "
				sReturnSQL = sReturnSQL & ", [PricedOK] "
				sReturnSQL = sReturnSQL & ", [BookInFlag] "
				sReturnSQL = sReturnSQL & ", [ZeroCostConsignment] "
				sReturnSQL = sReturnSQL & ", [IsConsolidatedChild] "
				sReturnSQL = sReturnSQL & ", [IsConsolidatedParent] "
				sReturnSQL = sReturnSQL & ", [ConsolidatedParentID] "
				sReturnSQL = sReturnSQL & ", [CategoryID] "
				sReturnSQL = sReturnSQL & ", [IsDamaged] "
				sReturnSQL = sReturnSQL & ", [IsShort] "
				sReturnSQL = sReturnSQL & ", [IsLate] "
				sReturnSQL = sReturnSQL & ", [ReturnRequestID] "
				sReturnSQL = sReturnSQL & ", [SubcontractorID] "
				sReturnSQL = sReturnSQL & ", [IsSpecialRequirements] "
				sReturnSQL = sReturnSQL & ", [PickupDepotID] "
				sReturnSQL = sReturnSQL & ", [DeliveryDepotID] "
				sReturnSQL = sReturnSQL & ", [Job_Reference] "
				sReturnSQL = sReturnSQL & ", [StockOrderID] "
				sReturnSQL = sReturnSQL & ", [ChargeTypeID] "
				sReturnSQL = sReturnSQL & ", [EDIResponseRequired] "
				sReturnSQL = sReturnSQL & ", [TransitDays] "
				sReturnSQL = sReturnSQL & ", [IsOversizeLoad] "
				sReturnSQL = sReturnSQL & ", [AssignedToID] "
				sReturnSQL = sReturnSQL & ", [IsHandUnload] "
				sReturnSQL = sReturnSQL & ", [IsTailLift] "
				sReturnSQL = sReturnSQL & ", [IsPhoneCall] "
				sReturnSQL = sReturnSQL & ", [IsChepTransfer] "
				sReturnSQL = sReturnSQL & ", [IsTimeslot] "
				sReturnSQL = sReturnSQL & ", [IsPickupBooking] "
				sReturnSQL = sReturnSQL & ", [LoadInterfaced] "
				sReturnSQL = sReturnSQL & ", [LoadInterfacedDate] "
				sReturnSQL = sReturnSQL & ", [PalletPickUpForConsignmentID] "
				sReturnSQL = sReturnSQL & ", [RequiresPreDelivery] "
				sReturnSQL = sReturnSQL & ", [PreDeliveryCompleted] "
				sReturnSQL = sReturnSQL & ", [PreDeliveryBookinDate] "
				sReturnSQL = sReturnSQL & ", [PreDeliveryRejected] "
				sReturnSQL = sReturnSQL & ", [DirectDeliveryFlag] "
				sReturnSQL = sReturnSQL & ", [TotalCost] "
				sReturnSQL = sReturnSQL & ", [PickupArrivedDate] "
				sReturnSQL = sReturnSQL & ", [PickupArrivedUserID] "
				sReturnSQL = sReturnSQL & ", [ConsignmentPickupOptionID] "
				sReturnSQL = sReturnSQL & ", [ActualPickupDate] "
				sReturnSQL = sReturnSQL & ", [TotalWeight] "
				sReturnSQL = sReturnSQL & ", [TotalItems] "
				sReturnSQL = sReturnSQL & ", [TotalCostWeight] "
				sReturnSQL = sReturnSQL & ", [ContainerPickupSenderID] "
				' The vbNewLine after a few columns only splits the text into lines. SQL Server
				' reads it as whitespace, so it has no effect on the statement.
				sReturnSQL = sReturnSQL & ", [ContainerPickupDirectFlag] " & vbNewLine
				sReturnSQL = sReturnSQL & ", [ContainerDropOffReceiverID] "
				sReturnSQL = sReturnSQL & ", [ContainerDropOffDirectFlag] " & vbNewLine
				' The two residential flags close the column list. Their values are the last two
				' entries in VALUES, and any new column should be added after them in both lists.
				sReturnSQL = sReturnSQL & ", [SenderResidentialFlag] "
				sReturnSQL = sReturnSQL & ", [ReceiverResidentialFlag] "

				' Ends the column list. The VALUES list that follows must produce exactly one
				' expression per column named above.
				sReturnSQL = sReturnSQL & " ) " & vbNewLine
				sReturnSQL = sReturnSQL & " VALUES "
				sReturnSQL = sReturnSQL & " ( "

				' When sConsignmentNoSQL is not empty, it is inserted as raw SQL instead of a
				' quoted literal, so the caller can pass an expression to be evaluated at
				' execution time. When it is empty, which is the default, the object's
				' Consignment_Number is quoted through Str2SQL. If Nothing is passed, .Length
				' throws and the Catch returns the error statement.
				If sConsignmentNoSQL.Length > 0 Then
					sReturnSQL = sReturnSQL & "  " & sConsignmentNoSQL
				Else
					sReturnSQL = sReturnSQL & "  " & typConnection.dbcConnector.Str2SQL(.Consignment_Number)
				End If
				' Works the same way for the reference: the object's _Consignment_ReferenceSQL
				' field, when not empty, is used as a raw SQL expression. Otherwise the
				' Consignment_Reference property is quoted.
				If ._Consignment_ReferenceSQL.Length > 0 Then
					sReturnSQL = sReturnSQL & ", " & ._Consignment_ReferenceSQL
				Else
					sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.Consignment_Reference)
				End If
				' Date members go through Date2SQL and string members through Str2SQL. How each of
				' those renders an unset value is decided inside DBConnector, not here.
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.Consignment_Date)
				' IDs, flags and amounts that are not wrapped in Str2SQL or Date2SQL are
				' concatenated unquoted. Their text form must therefore already be a valid SQL
				' literal for the column.
				sReturnSQL = sReturnSQL & ", " & .DebtorID
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
				sReturnSQL = sReturnSQL & ", " & .SenderID
				sReturnSQL = sReturnSQL & ", " & .SenderAddressID
				sReturnSQL = sReturnSQL & ", " & .SenderManAddress
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.SenderName)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.SenderContactName)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.SenderTelephoneNo)
				sReturnSQL = sReturnSQL & ", " & .SenderAreaID
				sReturnSQL = sReturnSQL & ", " & .PickupFlag
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickupDate)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickupTimeFrom)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickupTimeTo)
				sReturnSQL = sReturnSQL & ", " & .ReceiverID
				sReturnSQL = sReturnSQL & ", " & .ReceiverAddressID
				sReturnSQL = sReturnSQL & ", " & .ReceiverManAddress
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverContactName)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephoneNo)
				sReturnSQL = sReturnSQL & ", " & .ReceiverAreaID
				sReturnSQL = sReturnSQL & ", " & .DeliveryFlag
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryDate)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryTime)
				sReturnSQL = sReturnSQL & ", " & .FinancialStatusID
				sReturnSQL = sReturnSQL & ", " & .PhysicalStatusID
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.Instructions)
				sReturnSQL = sReturnSQL & ", " & .FreightTypeID
				sReturnSQL = sReturnSQL & ", " & .SalesmanID
				sReturnSQL = sReturnSQL & ", " & .PrintedFlag
				sReturnSQL = sReturnSQL & ", " & .PODRequiredFlag
				sReturnSQL = sReturnSQL & ", " & .TransportModeID
				sReturnSQL = sReturnSQL & ", " & .ChargeZoneID
				sReturnSQL = sReturnSQL & ", " & .DGClassID
				sReturnSQL = sReturnSQL & ", " & .DGSubClassID
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
				sReturnSQL = sReturnSQL & ", " & .DGPackGroupID
				sReturnSQL = sReturnSQL & ", " & .EnteredByID
				sReturnSQL = sReturnSQL & ", " & .SubTotal
				sReturnSQL = sReturnSQL & ", " & .OrgSubTotal
				sReturnSQL = sReturnSQL & ", " & .OverrideSubTotal
				sReturnSQL = sReturnSQL & ", " & .ExtraCharges
				sReturnSQL = sReturnSQL & ", " & .Tax
				sReturnSQL = sReturnSQL & ", " & .Total
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.Note)
				sReturnSQL = sReturnSQL & ", " & .Forwarding_PreforwarderID
				sReturnSQL = sReturnSQL & ", " & .Forwarding_OnforwarderID
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.Forwarding_PreforwardingReference)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.PricingDetail)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.InsurerOfGoods)
				sReturnSQL = sReturnSQL & ", " & .InsuredValue
				' LastUpdated and DateEntered both come from the server clock at execution time,
				' not from the object. Any value the object holds for these two columns does not
				' reach the INSERT.
				sReturnSQL = sReturnSQL & ", " & "GetDate() "
				sReturnSQL = sReturnSQL & ", " & .LastUserID
				sReturnSQL = sReturnSQL & ", " & "getdate() "
				sReturnSQL = sReturnSQL & ", " & .AutoPickup
				sReturnSQL = sReturnSQL & ", " & .AutoDelivery
				sReturnSQL = sReturnSQL & ", " & .CubicWeight
				sReturnSQL = sReturnSQL & ", " & .ChargeWeight
				sReturnSQL = sReturnSQL & ", " & .CubicOnForwardWeight
				sReturnSQL = sReturnSQL & ", " & .ChargeOnForwardWeight
				sReturnSQL = sReturnSQL & ", " & .CustomerManAddress
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerAddress)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerContactName)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerName)
				sReturnSQL = sReturnSQL & ", " & .CNQuoteID
				sReturnSQL = sReturnSQL & ", " & .CustomerOrderID
				sReturnSQL = sReturnSQL & ", " & .ConsignImported
				sReturnSQL = sReturnSQL & ", " & .WebUserID
				' ContainerID and SealNo are read from the underscore-prefixed members rather than
				' through properties. The seal number is quoted while the container ID goes in
				' unquoted.
				sReturnSQL = sReturnSQL & ", " & ._ContainerID
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(._SealNo)
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.PrintDate)
				sReturnSQL = sReturnSQL & ", " & .PrintCount
				' ToString is called before quoting, so both calc-description members can be
				' non-string objects. If either is Nothing, the call throws and the whole INSERT
				' is replaced by the error statement.
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.ExtraChargeCalcDescription.ToString)
				sReturnSQL = sReturnSQL & ", " & .ExtraChargesPricedOK
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.ConsignmentCalcDescription.ToString)
				sReturnSQL = sReturnSQL & ", " & .PricedOK
				sReturnSQL = sReturnSQL & ", " & .BookInFlag
				sReturnSQL = sReturnSQL & ", " & .ZeroCostConsignment
				sReturnSQL = sReturnSQL & ", " & .IsConsolidatedChild
				sReturnSQL = sReturnSQL & ", " & .IsConsolidatedParent
				sReturnSQL = sReturnSQL & ", " & .ConsolidatedParentID
				sReturnSQL = sReturnSQL & ", " & .CategoryID
				sReturnSQL = sReturnSQL & ", " & .IsDamaged
				sReturnSQL = sReturnSQL & ", " & .IsShort
				sReturnSQL = sReturnSQL & ", " & .IsLate
				sReturnSQL = sReturnSQL & ", " & .ReturnRequestID
				sReturnSQL = sReturnSQL & ", " & .SubcontractorID
				sReturnSQL = sReturnSQL & ", " & .IsSpecialRequirements
				sReturnSQL = sReturnSQL & ", " & .PickupDepotID
				sReturnSQL = sReturnSQL & ", " & .DeliveryDepotID
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Str2SQL(.Job_Reference)
				sReturnSQL = sReturnSQL & ", " & .StockOrderID
				sReturnSQL = sReturnSQL & ", " & .ChargeTypeID
				sReturnSQL = sReturnSQL & ", " & .EDIResponseRequired
				sReturnSQL = sReturnSQL & ", " & .TransitDays
				sReturnSQL = sReturnSQL & ", " & .IsOversizeLoad
				sReturnSQL = sReturnSQL & ", " & .AssignedToID
				sReturnSQL = sReturnSQL & ", " & .IsHandUnload
				sReturnSQL = sReturnSQL & ", " & .IsTailLift
				sReturnSQL = sReturnSQL & ", " & .IsPhoneCall
				sReturnSQL = sReturnSQL & ", " & .IsChepTransfer
				sReturnSQL = sReturnSQL & ", " & .IsTimeslot
				sReturnSQL = sReturnSQL & ", " & .IsPickupBooking
				sReturnSQL = sReturnSQL & ", " & .LoadInterfaced
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.LoadInterfacedDate)
				sReturnSQL = sReturnSQL & ", " & .PalletPickUpForConsignmentID
				sReturnSQL = sReturnSQL & ", " & .RequiresPreDelivery
				sReturnSQL = sReturnSQL & ", " & .PreDeliveryCompleted
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.PreDeliveryBookinDate)
				sReturnSQL = sReturnSQL & ", " & .PreDeliveryRejected
				sReturnSQL = sReturnSQL & ", " & .DirectDeliveryFlag
				sReturnSQL = sReturnSQL & ", " & .TotalCost
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickupArrivedDate)
				sReturnSQL = sReturnSQL & ", " & .PickupArrivedUserID
				sReturnSQL = sReturnSQL & ", " & .ConsignmentPickupOptionID
				sReturnSQL = sReturnSQL & ", " & typConnection.dbcConnector.Date2SQL(.ActualPickupDate)
				sReturnSQL = sReturnSQL & ", " & .TotalWeight
				sReturnSQL = sReturnSQL & ", " & .TotalItems
				sReturnSQL = sReturnSQL & ", " & .TotalCostWeight
				sReturnSQL = sReturnSQL & ", " & .ContainerPickupSenderID
				sReturnSQL = sReturnSQL & ", " & .ContainerPickupDirectFlag
				sReturnSQL = sReturnSQL & ", " & .ContainerDropOffReceiverID
				sReturnSQL = sReturnSQL & ", " & .ContainerDropOffDirectFlag
				' The last two values match the last two columns, SenderResidentialFlag and
				' ReceiverResidentialFlag. Keep this pairing when adding fields.
				sReturnSQL = sReturnSQL & ", " & .SenderResidentialFlag
				sReturnSQL = sReturnSQL & ", " & .ReceiverResidentialFlag
				' Closes the VALUES list. The trailing newline keeps this statement on its own
				' line if the caller joins it with more SQL.
				sReturnSQL = sReturnSQL & " ) " & vbNewLine
			End With
		Catch ex As Exception
			' Replaces whatever was built, so a failed build reaches the database as a call to
			' LogCriticalError with 'GetSQL_Insert_TMS_Consignment' rather than as a broken
			' INSERT. The method name comes from reflection at run time, so it follows any
			' renaming of this function.
			sReturnSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			' The exception is also passed to the connection's handler with Critical style. This
			' happens after the fallback SQL has already been assigned.
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		' The string is returned without being run. Executing it, and checking whether it was the
		' INSERT or the error call, is left to the caller.
		Return sReturnSQL
	End Function

	''--
	'' Purpose				: Returns TMS_Consignment SQL for COM Interface
	'' Inputs				 : Consignment ID, New Delivery Date, Connection Object
	'' Date Of Creation		: 22/02/2008
	'' Last Modification	: 22/02/2008
	''	Last Modification	: 22/02/2008 - Log ID 857 - Created
	Public Overloads Shared Function GetSQL_Update_DeliveryDate(ByVal lConsignmentID As Long _
																, ByVal dtNewDate As Date _
																, ByVal typConnection As clsConnectionVars) As String

		' Same pattern as the INSERT: either the UPDATE text or the LogCriticalError call is
		' returned.
		Dim sReturnSQL As String = ""

		'Initialise SQL variables
		Try
			'start building SQL
			'----------------------------------------------------------------------------------------------
			sReturnSQL = " UPDATE TMS_Consignment" & _
						 " SET DeliveryDate = " & typConnection.dbcConnector.Date2SQL(dtNewDate)
			' Filters by primary key, so at most one row changes. For example, ID 42 gives "UPDATE
			' TMS_Consignment SET DeliveryDate = <Date2SQL text> WHERE ID = 42". An ID with no
			' matching row updates nothing and raises no error.
			sReturnSQL = sReturnSQL & _
						 " WHERE ID = " & lConsignmentID

		Catch ex As Exception
			' On failure this returns the error-logging EXEC, named 'GetSQL_Update_DeliveryDate',
			' in place of the UPDATE.
			sReturnSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sReturnSQL
	End Function


	''--
	'' Purpose				: Returns TMS_Consignment SQL for COM Interface
	'' Inputs				 : Consignment ID, New Pickup Date, Connection Object
	'' Date Of Creation		: 22/02/2008
	'' Last Modification	: 22/02/2008
	''	Last Modification	: 22/02/2008 - Log ID 858 - Created
	Public Overloads Shared Function GetSQL_Update_PickupDate(ByVal lConsignmentID As Long _
																, ByVal dtNewDate As Date _
																, ByVal typConnection As clsConnectionVars) As String

		' Mirrors the delivery-date builder, except that it writes the PickupDate column.
		Dim sReturnSQL As String = ""

		'Initialise SQL variables
		Try
			'start building SQL
			'----------------------------------------------------------------------------------------------
			sReturnSQL = " UPDATE TMS_Consignment" & _
						 " SET PickupDate = " & typConnection.dbcConnector.Date2SQL(dtNewDate)
			' Filters on the row ID only. No other condition such as status is checked, so the
			' pickup date is overwritten whatever the current value is.
			sReturnSQL = sReturnSQL & _
						 " WHERE ID = " & lConsignmentID

		Catch ex As Exception
			' On failure this returns the error-logging EXEC, named 'GetSQL_Update_PickupDate',
			' instead of the UPDATE.
			sReturnSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sReturnSQL
	End Function

	''--
	'' Purpose				: Returns TMS_Consignment SQL for COM Interface
	'' Inputs				 : Consignment ID, New Financial Status ID, Existing Status ID, Connection Object
	'' Date Of Creation		: 08/05/2008
	'' Last Modification	: 08/05/2008
	''	Last Modification	: 08/05/2008 - Log ID 878 - Added FinancialStatus as parameter
	Public Overloads Shared Function GetSQL_Update_ConsignmentFinStatus(ByVal lConsignmentID As Long _
																, ByVal lConsignmentFinancialStatusID As Long _
																, ByVal lExistStatusID As Long _
																, ByVal typConnection As clsConnectionVars) As String

		' Holds the conditional status UPDATE, or the error statement if building it fails.
		Dim sReturnSQL As String = ""

		'Initialise SQL variables
		Try
			'start building SQL
			'----------------------------------------------------------------------------------------------
			sReturnSQL = " UPDATE TMS_Consignment" & _
						 " SET FinancialStatusID = " & lConsignmentFinancialStatusID
			' The extra FinancialStatusID condition makes this a compare-and-set: the row changes
			' only while it still has the expected status. For example, ID 42, new status 3 and
			' existing status 2 give "... SET FinancialStatusID = 3 WHERE ID = 42 AND
			' FinancialStatusID = 2". If the row has already moved to status 4, zero rows are
			' affected, and the affected-row count is how the caller can tell.
			sReturnSQL = sReturnSQL & _
						 " WHERE ID = " & lConsignmentID & _
						 " AND FinancialStatusID = " & lExistStatusID

		Catch ex As Exception
			' On failure this returns the error-logging EXEC, named
			' 'GetSQL_Update_ConsignmentFinStatus'.
			sReturnSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sReturnSQL
	End Function

	''--
	'' Purpose				: Returns TMS_Consignment SQL for COM Interface
	'' Inputs				 : Consignment ID, Printed Flag, Connection Object
	'' Date Of Creation		: 15/06/2010
	'' Last Modification	: 15/06/2010
	''	Last Modification	: 15/06/2010 - Log ID 00090 - Added Printed Flag
	Public Overloads Shared Function GetSQL_UpdatePrintedFlag(ByVal lConsignmentID As Long _
																, ByVal ynPrinted As YesNoType _
															, ByVal typConnection As clsConnectionVars) As String

		' Holds the printed-flag UPDATE, or the error statement if building it fails.
		Dim sReturnSQL As String = ""

		'Initialise SQL variables
		Try
			' This builder changes PrintCount and PrintDate as well as PrintedFlag, depending on
			' the flag passed in.
			sReturnSQL = " UPDATE TMS_Consignment "
			' The YesNoType value is concatenated directly, so its underlying numeric value is
			' what gets stored in PrintedFlag.
			sReturnSQL = sReturnSQL & " SET PrintedFlag = " & ynPrinted
			' Only YesNoType.Yes counts as a print. Every other value resets the counter, and
			' those values leave PrintDate unchanged.
			If ynPrinted = YesNoType.Yes Then
				' The increment is done by the database, so repeated prints add up without the row
				' being read first. For example, a count of 2 becomes 3. If PrintCount is NULL,
				' NULL + 1 stays NULL under standard SQL rules.
				sReturnSQL = sReturnSQL & " , PrintCount = PrintCount + 1 "
				' Stamps the print time from the server clock at execution, not from the client
				' machine.
				sReturnSQL = sReturnSQL & " , PrintDate = getdate() "

			Else
				' Clearing the flag sets the count back to 0. For example, 3 becomes 0, and the
				' next Yes brings it to 1.
				sReturnSQL = sReturnSQL & " , PrintCount = 0 "
			End If
			' The WHERE clause is added after the SET branches so it applies to both the Yes and
			' the reset variants.
			sReturnSQL = sReturnSQL & " WHERE ID = " & lConsignmentID
		Catch ex As Exception
			' On failure this returns the error-logging EXEC, named 'GetSQL_UpdatePrintedFlag'.
			sReturnSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		' Returns the UPDATE text or the error call; nothing is executed here.
		Return sReturnSQL
	End Function


	''--
	'' Purpose				: Returns TMS_Consignment SQL for COM Interface
	'' Inputs				 : Consignment ID, Connection Object
	'' Date Of Creation		: 09/12/2010
	'' Last Modification	: 09/12/2010
	''	Last Modification	: 09/12/2010 - Log ID 00125 - Created
	Public Overloads Shared Function GetSQL_UpdatePickupAttempts(ByVal lConsignmentID As Long _
															, ByVal typConnection As clsConnectionVars) As String

		' Holds the pickup-attempt increment, or the error statement if building it fails.
		Dim sReturnSQL As String = ""

		'Initialise SQL variables
		Try
			' Adds an empty string followed by a newline, so the statement starts on a fresh line.
			' This has no effect on how SQL Server reads it.
			sReturnSQL = sReturnSQL & "" & vbNewLine
			sReturnSQL = sReturnSQL & " UPDATE TMS_Consignment " & vbNewLine
			' Increments in the database, so concurrent callers each add one without reading the
			' row first. For example, 1 becomes 2. A NULL count stays NULL.
			sReturnSQL = sReturnSQL & "   SET PickupAttempts = PickupAttempts + 1 " & vbNewLine

			' Only the row with this ID is counted. An unknown ID updates nothing and raises no
			' error.
			sReturnSQL = sReturnSQL & " WHERE ID = " & lConsignmentID
		Catch ex As Exception
			' On failure this returns the error-logging EXEC, named 'GetSQL_UpdatePickupAttempts',
			' in place of the UPDATE.
			sReturnSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		' Returns the text for the caller to run, as every builder in this class does.
		Return sReturnSQL
	End Function

#End Region

End Class
