' Reads, writes and changes the status of sales quote rows in the SalesOrder_Quote table, mapping
' each row to and from a cls_SalesOrder object. Reads build a SELECT with GetSQL_SalesOrder and
' map one row with Populate_SalesOrder. Unless only the header is wanted, reads then load the
' destination address, the customer or prospect, the warehouse flags and the fleet. Inserts and
' updates save the address, fleet or odometer data, the header row, the lines and the extra
' charges in that order, each step only if the previous one succeeded, inside a single connector
' transaction. The method opens and closes that transaction itself unless the caller passes
' bWithinTxn as True. Shared fields cache the cancellation status IDs and a defaults object
' between calls.
Imports AdvancedTextBox
Imports ManageParameters
Imports DBConnector
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports ICS_Security
Imports StdGrid

''' <summary>
''' Only GetDetails is an instance member, serving the iGetDetails lookup. Every other member is
''' Shared and takes a clsConnectionVars, whose dbcConnector runs the SQL and whose chlHandler
''' reports errors.
''' </summary>
Public Class clsSalesOrder_Quote
	Implements iGetDetails

	''' <summary>
	''' These three status IDs are read from the parameters table on the first CancelSalesOrder call
	''' and then kept for the life of the process. A value of zero in the first field means they
	''' have not been loaded yet.
	''' </summary>
	Private Shared _lCancelledOpStatusID As Long
	Private Shared _lCancelledFinStatusID As Long
	Private Shared _lPricedFinStatusID As Long

	Private Shared _hstTaxRates As Hashtable

	''' <summary>
	''' Defaults for the SALES_ORDER group. UpdateSalesOrder or PopulateFleet creates the object on
	''' first use, and every later call reuses it, whichever connection it came from.
	''' </summary>
	Private Shared _typDefault As clsDefaultValueVar

	''' <summary>
	''' Sets FinancialStatusID and SalesOrderID on one quote row with a single UPDATE. When
	''' bWithinTxn is False, the method opens its own transaction around that statement and commits
	''' it on success or rolls it back on failure. When bWithinTxn is True, it only executes the
	''' statement, and the caller must commit or roll back based on the Boolean result. An exception
	''' is reported through the handler, and the method returns False.
	''' </summary>
	Public Shared Function UpdateFinancialStatusID(lFinancialStatusID As Long, lSalesQuoteID As Long, bWithinTxn As Boolean, lSalesOrderID As Long, typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String
		Dim fOK As Boolean = False
		Try

			sSQL = ""
			sSQL = "UPDATE [SalesOrder_Quote] SET"
			sSQL &= " FinancialStatusID = " & lFinancialStatusID
			sSQL &= ", SalesOrderID = " & lSalesOrderID
			sSQL &= " WHERE [ID] = " & lSalesQuoteID

			With typConnection.dbcConnector

				' A transaction is opened here only when the caller is not already running one, so
				' nested calls never begin a second transaction on the same connector.
				If Not bWithinTxn Then
					.BeginTransaction()
				End If

				fOK = .ExecTransaction(sSQL)

				If Not bWithinTxn Then
					If fOK Then
						.CommitTransaction()
					Else
						.RollbackTransaction()
					End If
				End If
			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return fOK

	End Function

	''' <summary>
	''' Wraps the search-clause overload by passing " WHERE [ID] = n". If no row has that ID, the
	''' caller gets a blank cls_SalesOrder with ID 0, not Nothing, because Populate_SalesOrder
	''' returns its new object unfilled when the dataset is empty.
	''' </summary>
	Public Shared Function GetSalesOrder(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_SalesOrder
		Dim typ As New cls_SalesOrder
		Dim sSQL As String
		Try

			sSQL = " WHERE [ID] = " & lSalesOrderID
			typ = GetSalesOrder(sSQL, typConnection, bHeaderOnly)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typ
	End Function

	''' <summary>
	''' sSearchClause is appended as-is after the FROM clause, so it must supply its own leading
	''' space and keyword, for example " WHERE [ID] = 12". When several rows match, only the first
	''' is mapped. When bHeaderOnly is False, the extra lookups fill the returned object in place
	''' after the header has been mapped.
	''' </summary>
	Public Shared Function GetSalesOrder(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_SalesOrder
		Dim typ As New cls_SalesOrder
		Dim sSQL As String	'Holds queries to be executed
		Try

			'Get data for selected order (1 item) into dataset
			sSQL = GetSQL_SalesOrder(typConnection, sSearchClause)
			typ = Populate_SalesOrder(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

			If Not bHeaderOnly Then
				clsAddress.GetAddress(typConnection, typ.DestinationAddressID, typ.DestinationAddress)
				' The customer takes precedence. Only a quote whose CustomerID is 0 loads a
				' prospect, using ProspectID. The other party property is left as the header
				' mapping set it.
				If typ.CustomerID <> 0 Then
					typ.Customer = clsDebtor.GetDebtor(typ.CustomerID, typConnection, False, False)
				Else
					typ.Prospect = clsProspect.GetProspect(typ.ProspectID, typConnection, False)
				End If

				' Both calls need WarehouseID and NumField1 from the mapped header, so they must
				' stay after Populate_SalesOrder.
				PopulateWarehouse(typ, typConnection)
				PopulateFleet(typ, typConnection)
			End If


		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typ
	End Function

	''' <summary>
	''' Saves an existing quote and all of its children. The steps run in order: destination
	''' address, fleet or odometer, header UPDATE, lines, then extra charges. Each step runs only
	''' while fOK is still True. bFinancialOnly skips the address save, but the full header row is
	''' still rewritten from the object. bDeleteLines is accepted, but nothing in this method reads
	''' it. The return value is True only if every step succeeded and, when the method owns the
	''' transaction, the commit also succeeded.
	''' </summary>
	Public Shared Function UpdateSalesOrder(ByVal typSalesOrder As cls_SalesOrder, bFinancialOnly As Boolean, ByVal typConnection As clsConnectionVars, Optional bDeleteLines As Boolean = False, Optional bWithinTxn As Boolean = False) As Boolean
		Dim fOK As Boolean = False
		Dim sSQL As String
		Try
			'--------------------------------------------------------------------------------------------------------------
			'--------------------------------------------------------------------------------------------------------------
			sSQL = ""

			' The shared defaults object is created lazily on the first save. After that, every
			' caller reuses it.
			If _typDefault Is Nothing Then
				_typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")
			End If

			If Not bWithinTxn Then
				typConnection.dbcConnector.BeginTransaction()
			End If

			' Create new address record and save address ID.
			If Not bFinancialOnly Then
				' SaveAddress returns the stored address ID, and the ID is written back before the
				' header SQL is built, so the header row links to it. A returned value below 0
				' counts as failure, which leaves fOK False. In that case, unless bFinancialOnly
				' is set, no fleet, header, line or charge SQL runs.
				typSalesOrder.DestinationAddressID = clsAddress.SaveAddress(typSalesOrder.DestinationAddress, typConnection)
				If typSalesOrder.DestinationAddressID > -1 Then
					fOK = True
				End If
			End If

			' NumField1 holds the fleet ID. PopulateFleet reads it back with WHERE ID = NumField1.
			' When it is 0, a new fleet row is inserted and its ID is copied into NumField1 before
			' the header UPDATE is built, so the header stores the link. Otherwise, a positive
			' OdometerIndicated inserts one odometer reading and then updates the fleet's
			' odometer. The second statement runs only if the first one succeeded.
			If (fOK Or bFinancialOnly) AndAlso typSalesOrder._HasFleetDetails Then

				If typSalesOrder.NumField1 = 0 Then
					fOK = clsFleet.InsertFleet(typSalesOrder.Fleet, typConnection, True)
					typSalesOrder.NumField1 = typSalesOrder.Fleet.ID
				Else
					If typSalesOrder.Fleet.OdometerIndicated > 0 Then
						Dim typOdo As cls_TMS_OdometerReading
						typOdo = clsFleet.PopulateOdometerReading(typSalesOrder.Fleet, typConnection)
						typOdo.FleetID = typSalesOrder.Fleet.ID

						sSQL = clsOdometerReading.GetSQL_Insert_TMS_OdometerReading(typOdo, typConnection)
						fOK = typConnection.dbcConnector.ExecTransaction(sSQL)
						If fOK Then
							sSQL = clsFleet.GetSQL_UpdateFleetOdo(typOdo, typConnection)
							fOK = typConnection.dbcConnector.ExecTransaction(sSQL)
						End If
					End If
				End If
			End If

			' Update SalesOrder record.
			If fOK Or bFinancialOnly Then
				sSQL = GetSQL_Update_SalesOrder(typSalesOrder, typConnection)
				fOK = typConnection.dbcConnector.ExecTransaction(sSQL)
			End If

			' Lines are saved only after the header has been written, so they can refer to the
			' saved quote.
			If fOK Then
				' Save sales order lines
				fOK = clsSalesOrderLine_Quote.SaveSalesOrderLines(typSalesOrder, typConnection)
			End If

			If fOK Then
				' Save sales order extra charges
				fOK = clsSalesOrderExtraCharge_Quote.SaveSalesOrderExtraCharges(typSalesOrder, typConnection)
			End If

			'--------------------------------------------------------------------------------------------------------------
			'--------------------------------------------------------------------------------------------------------------
			If Not bWithinTxn Then
				If fOK Then
					fOK = typConnection.dbcConnector.CommitTransaction()
				End If

				If Not fOK Then
					typConnection.dbcConnector.RollbackTransaction()
					If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					End If
				End If
			End If

		Catch ex As Exception
			' On an exception, the method rolls back only the transaction it opened itself, and
			' the result is forced to False.
			If Not bWithinTxn Then
				typConnection.dbcConnector.RollbackTransaction()
			End If
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

			fOK = False
		End Try

		UpdateSalesOrder = fOK
	End Function

	''' <summary>
	''' insert a new sales order record
	''' </summary>
	''' <remarks></remarks>
	Public Shared Function InsertSalesOrder(typSalesOrder As cls_SalesOrder, typConnection As clsConnectionVars,
									  Optional bWithinTxn As Boolean = False) As String
		Dim sOrderNo As String = ""
		Try

			Dim fOK As Boolean = False
			Dim sSQL As String
			Dim dsData As DataSet
			Dim sWarehousePrefix As String
			Dim lID As Long

			' Ensure BackOrderNo is set
			typSalesOrder.BackOrderNo = "00"

			'--------------------------------------------------------------------------------------------------------------
			'--------------------------------------------------------------------------------------------------------------
			sSQL = ""

			If Not bWithinTxn Then
				typConnection.dbcConnector.BeginTransaction()
			End If

			' Create new address record and save address ID.
			typSalesOrder.DestinationAddressID = clsAddress.SaveAddress(typSalesOrder.DestinationAddress, typConnection)
			' A returned address ID below 0 marks failure, and that blocks the fleet step and the
			' DECLARE of the order number variable below.
			If typSalesOrder.DestinationAddressID > -1 Then
				fOK = True
			End If

			' The fleet rules match UpdateSalesOrder. A NumField1 of 0 creates a fleet row and
			' stores its ID in NumField1 before the INSERT text is built. Otherwise, a positive
			' odometer reading is recorded and then copied onto the fleet.
			If fOK AndAlso typSalesOrder._HasFleetDetails Then

				If typSalesOrder.NumField1 = 0 Then
					fOK = clsFleet.InsertFleet(typSalesOrder.Fleet, typConnection, True)
					typSalesOrder.NumField1 = typSalesOrder.Fleet.ID
				Else
					If typSalesOrder.Fleet.OdometerIndicated > 0 Then
						Dim typOdo As cls_TMS_OdometerReading
						typOdo = clsFleet.PopulateOdometerReading(typSalesOrder.Fleet, typConnection)
						typOdo.FleetID = typSalesOrder.Fleet.ID

						sSQL = clsOdometerReading.GetSQL_Insert_TMS_OdometerReading(typOdo, typConnection)
						fOK = typConnection.dbcConnector.ExecTransaction(sSQL)
						If fOK Then
							sSQL = clsFleet.GetSQL_UpdateFleetOdo(typOdo, typConnection)
							fOK = typConnection.dbcConnector.ExecTransaction(sSQL)
						End If
					End If
				End If
			End If


			' Looks up the warehouse's own order-number prefix, if that warehouse uses one, and
			' passes it to the number generator so the new number carries it.
			sWarehousePrefix = clsWarehouse.GetOrderNumberPrefix_IfUsed(typSalesOrder.WarehouseID, typConnection)

			' GenerateNumber returns an SQL expression for the next SALES_ORDER_QUOTE number. That
			' expression is assigned to @OrderNo ahead of the INSERT in the same batch, because
			' GetSQL_Insert_SalesOrder writes @OrderNo as the OrderNo value. A SQL variable exists
			' only within the batch that declares it, so both parts must go through one
			' ExecTransaction call.
			If fOK Then
				sSQL &= "DECLARE @OrderNo as nvarchar(20)" & vbCrLf
				sSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "SALES_ORDER_QUOTE", sWarehousePrefix, "", False, "", 0, False) & ")" & vbCrLf
			End If

			sSQL &= GetSQL_Insert_SalesOrder(typSalesOrder, typConnection)
			fOK = typConnection.dbcConnector.ExecTransaction(sSQL)

			' Get order ID
			lID = typConnection.dbcConnector.Identity
			typSalesOrder.ID = lID

			' OrderNo was generated on the server, so the object only learns it by reading the new
			' row back. If the read finds nothing, OrderNo keeps its previous value.
			sSQL = "SELECT OrderNo FROM SalesOrder_Quote WHERE ID = " & typSalesOrder.ID
			dsData = typConnection.dbcConnector.GetDataSet(sSQL)
			If typConnection.dbcConnector.DatasetIsEmpty(dsData) = TrueFalseErrorType.False Then
				typSalesOrder.OrderNo = dsData.Tables(0).Rows(0)("OrderNo").ToString
			End If

			If fOK Then
				' Save sales order lines
				fOK = clsSalesOrderLine_Quote.SaveSalesOrderLines(typSalesOrder, typConnection)
			End If

			If fOK Then
				' Save sales order extra charges
				fOK = clsSalesOrderExtraCharge_Quote.SaveSalesOrderExtraCharges(typSalesOrder, typConnection)
			End If

			'--------------------------------------------------------------------------------------------------------------
			'--------------------------------------------------------------------------------------------------------------
			If Not bWithinTxn Then
				' The commit happens only when this method opened the transaction. A failed commit
				' leads to a rollback and an error report, just like a failed step.
				If fOK Then
					fOK = typConnection.dbcConnector.CommitTransaction()
				End If

				If Not fOK Then
					typConnection.dbcConnector.RollbackTransaction()
					If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					End If
				End If
			End If

			' "" signals failure to callers, because a successful insert always returns the
			' generated number.
			If fOK Then
				Return typSalesOrder.OrderNo
			Else
				Return ""
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sOrderNo

	End Function

	''' <summary>
	''' Loads the debtor named by CustomerID into the order and then fills that debtor's postal
	''' address in place. Unlike GetSalesOrder, which calls GetDebtor, this method builds the debtor
	''' directly from clsDebtor's SELECT and maps row 0. The only address it adds is the postal one.
	''' If no debtor row exists, Customer is set to whatever Populate_Debtor returns for an empty
	''' dataset.
	''' </summary>
	Public Shared Sub PopulateCustomer(typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars)
		Dim sSQL As String
		Dim lID As Long
		Dim dsTemp As DataSet
		Try

			lID = typSalesOrder.CustomerID
			sSQL = clsDebtor.GetSQL_Debtor(" WHERE ID = " & lID, typConnection, False)
			dsTemp = typConnection.dbcConnector.GetDataSet(sSQL)
			typSalesOrder.Customer = clsDebtor.Populate_Debtor(dsTemp, typConnection, 0, False)

			With typSalesOrder.Customer
				clsAddress.GetAddress(typConnection, .PostalAddressID, .PostalAddress)

			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try


	End Sub

	''' <summary>
	''' Sets the order's single-bin and stocktake flags from its warehouse row. Both flags are
	''' cleared first, so a value left over from an earlier warehouse never survives. Each flag
	''' becomes True only when its column equals YesNoType.Yes. A missing warehouse row or a dataset
	''' error leaves both flags False, and the error is also reported.
	''' </summary>
	Public Shared Sub PopulateWarehouse(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars)
		Dim sSQL As String
		Try
			typSalesOrder._WarehouseInStocktake = False
			typSalesOrder._WarehouseSingleBin = False

			sSQL = "SELECT SingleBinProduct,InStocktake FROM WMS_Warehouse WHERE ID = " & typSalesOrder.WarehouseID

			With typConnection
				Dim dsData As DataSet = .dbcConnector.GetDataSet(sSQL)
				Select Case .dbcConnector.DatasetIsEmpty(dsData)
					Case TrueFalseErrorType.True
						' No data
					Case TrueFalseErrorType.False
						If dsData.Tables(0).Rows(0).Item("SingleBinProduct") = YesNoType.Yes Then
							typSalesOrder._WarehouseSingleBin = True
						End If

						If dsData.Tables(0).Rows(0).Item("InStocktake") = YesNoType.Yes Then
							typSalesOrder._WarehouseInStocktake = True
						End If

					Case TrueFalseErrorType.Error
						.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				End Select
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Loads the fleet only when the SO_VEHICLE default is switched on. Val turns the stored
	''' default text into a number, which must equal the ID of the Yes entry in the yes/no table.
	''' For example, a default of "5" loads the fleet only if Yes has ID 5. Otherwise the method
	''' exits and leaves Fleet untouched.
	''' </summary>
	Public Shared Sub PopulateFleet(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars)
		Dim sSQL As String
		Try

			If _typDefault Is Nothing Then
				_typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")
			End If

			If Val(_typDefault.GetValue("SO_VEHICLE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) <> clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
				Exit Sub
			End If

			' NumField1 is read as the fleet ID, matching the value that InsertSalesOrder and
			' UpdateSalesOrder write into it. Row 0 of the result is mapped.
			sSQL = clsFleet.GetSQL_Fleet(" WHERE ID = " & typSalesOrder.NumField1, typConnection)
			Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			typSalesOrder.Fleet = clsFleet.Populate_Fleet(dsData, typConnection, 0)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try


	End Sub

	''' <summary>
	''' Maps row lRow of the first table into a new cls_SalesOrder. An empty dataset returns the
	''' blank object, and a dataset error is reported and also returns it blank. Every column named
	''' here must appear in GetSQL_SalesOrder's SELECT list, or the by-name lookup throws. If an
	''' exception occurs partway through, it is caught and the object is returned filled only up to
	''' the failing column.
	''' </summary>
	Public Shared Function Populate_SalesOrder(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SalesOrder
		Dim drRow As DataRow
		Dim fCheck As TrueFalseErrorType
		Dim typData As New cls_SalesOrder
		Try

			fCheck = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			Select Case fCheck
				Case TrueFalseErrorType.False
					drRow = dtsDataset.Tables(0).Rows(lRow)
					typData.ID = CLng(drRow("ID"))
					typData.OrderNo = drRow("OrderNo").ToString
					typData.BackOrderNo = drRow("BackOrderNo").ToString
					' Only the date columns are tested for DBNull. A NULL date leaves the property
					' at its default instead of failing the conversion.
					If Not IsDBNull(drRow("OrderDate")) Then
						typData.OrderDate = CDate(drRow("OrderDate"))
					End If
					typData.CustomerID = CLng(drRow("CustomerID"))
					typData.ProspectID = CLng(drRow("ProspectID"))
					typData.EmployeeID = CLng(drRow("EmployeeID"))
					typData.CustomerReference = drRow("CustomerReference").ToString
					typData.Reference = drRow("Reference").ToString
					typData.CustomerPickupFlag = CInt(drRow("CustomerPickupFlag"))
					typData.DestinationID = CLng(drRow("DestinationID"))
					typData.DestinationManAddress = CInt(drRow("DestinationManAddress"))
					typData.DestinationName = drRow("DestinationName").ToString
					typData.DestinationAddressID = CLng(drRow("DestinationAddressID"))
					typData.DestinationContactName = drRow("DestinationContactName").ToString
					typData.DestinationTelephoneNo = drRow("DestinationTelephoneNo").ToString
					typData.DestinationAreaID = CLng(drRow("DestinationAreaID"))
					typData.DeliveryFlag = CType(drRow("DeliveryFlag"), YesNoType)
					If Not IsDBNull(drRow("DeliveryDate")) Then
						typData.DeliveryDate = CDate(drRow("DeliveryDate"))
					End If
					If Not IsDBNull(drRow("DeliveryTimeFrom")) Then
						typData.DeliveryTimeFrom = CDate(drRow("DeliveryTimeFrom"))
					End If
					If Not IsDBNull(drRow("DeliveryTimeTo")) Then
						typData.DeliveryTimeTo = CDate(drRow("DeliveryTimeTo"))
					End If
					typData.WarehouseID = CLng(drRow("WarehouseID"))
					typData.DispatchBinID = CLng(drRow("DispatchBinID"))
					typData.OperationalStatusID = CLng(drRow("OperationalStatusID"))
					typData.FinancialStatusID = CLng(drRow("FinancialStatusID"))
					typData.Instructions = drRow("Instructions").ToString
					typData.OrderPrinted = CInt(drRow("OrderPrinted"))
					typData.DespatchDockedPrinted = CInt(drRow("DespatchDockedPrinted"))
					typData.AllowPartialBackorders = CType(drRow("AllowPartialBackorders"), YesNoType)
					typData.Operator = drRow("Operator").ToString
					typData.SubTotal = CDbl(drRow("SubTotal"))
					typData.LocalSubTotal = CDbl(drRow("LocalSubTotal"))
					typData.TotalExtraCharges = CDbl(drRow("TotalExtraCharges"))
					typData.LocalTotalExtraCharges = CDbl(drRow("LocalTotalExtraCharges"))
					typData.Tax = CDbl(drRow("Tax"))
					typData.LocalTax = CDbl(drRow("LocalTax"))
					typData.TotalAmount = CDbl(drRow("TotalAmount"))
					typData.LocalTotalAmount = CDbl(drRow("LocalTotalAmount"))
					typData.ExciseDutyAmount = CDec(drRow("ExciseDutyAmount"))
					typData.Notes = drRow("Notes").ToString
					If Not IsDBNull(drRow("LastUpdated")) Then
						typData.LastUpdated = CDate(drRow("LastUpdated"))
					End If
					typData.LastUserID = CLng(drRow("LastUserID"))
					typData.ChargeZoneID = CLng(drRow("ChargeZoneID"))
					typData.DeliveryRunID = CLng(drRow("DeliveryRunID"))
					typData.ConsignmentReference = drRow("ConsignmentReference").ToString
					If Not IsDBNull(drRow("DateEntered")) Then
						typData.DateEntered = CDate(drRow("DateEntered"))
					End If
					typData.EnteredByID = CLng(drRow("EnteredByID"))
					typData.SalesmanID = CLng(drRow("SalesmanID"))
					typData.SalesAreaID = CLng(drRow("SalesAreaID"))
					typData.TaxExemptFlag = CType(drRow("TaxExemptFlag"), YesNoType)
					typData.TaxExempt = drRow("TaxExempt").ToString
					typData.InvoiceID = CLng(drRow("InvoiceID"))
					typData.CarrierID = CLng(drRow("CarrierID"))
					typData.IsDirectInvoice = CType(drRow("IsDirectInvoice"), YesNoType)
					typData.IsCreditNote = CType(drRow("IsCreditNote"), YesNoType)
					typData.CreditStock = CType(drRow("CreditStock"), YesNoType)
					typData.CreditInvoiceID = CLng(drRow("CreditInvoiceID"))
					typData.CreditReasonID = CLng(drRow("CreditReasonID"))
					If Not IsDBNull(drRow("DespatchDate")) Then
						typData.DespatchDate = CDate(drRow("DespatchDate"))
					End If
					If Not IsDBNull(drRow("InvoiceDate")) Then
						typData.InvoiceDate = CDate(drRow("InvoiceDate"))
					End If
					typData.TaxTypeID = CLng(drRow("TaxTypeID"))
					typData.DeliveryRequired = CType(drRow("DeliveryRequired"), YesNoType)
					typData.SalesOrderID = CLng(drRow("SalesOrderID"))
					typData.NumField1 = CLng(drRow("NumField1"))
					typData.NumField2 = CLng(drRow("NumField2"))
					typData.TextField1 = CStr(drRow("TextField1"))
					typData.TextField2 = CStr(drRow("TextField2"))
					typData.TextField3 = CStr(drRow("TextField3"))
					typData.FlagField1 = CType(drRow("FlagField1"), YesNoType)
					typData.FlagField2 = CType(drRow("FlagField2"), YesNoType)
					typData.SubcontractorID = CLng(drRow("SubcontractorID"))
					typData.TransportModeID = CLng(drRow("TransportModeID"))
					' A second copy of the loaded operational status. Later edits to
					' OperationalStatusID do not change it, so the two can be compared.
					typData._OrigOperationalStatusID = CLng(drRow("OperationalStatusID"))

				' The Error case is reported here. Both the Error and True cases still return the
				' blank object.
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typData
	End Function

	''' <summary>
	''' Returns the SQL statement to insert a sales order record
	''' </summary>
	''' <param name="typSalesOrder">The inserted atttibutes</param>
	''' <returns>SQL statement  </returns>
	''' <remarks></remarks>
	Public Shared Function GetSQL_Insert_SalesOrder(typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typSalesOrder
				sSQL = " INSERT INTO [SalesOrder_Quote] "
				sSQL &= " ( "
				sSQL &= "  [OrderNo] "
				sSQL &= ", [BackOrderNo] "
				sSQL &= ", [OrderDate] "
				sSQL &= ", [CustomerID] "
				sSQL &= ", [ProspectID]"
				sSQL &= ", [EmployeeID] "
				sSQL &= ", [CustomerReference] "
				sSQL &= ", [Reference] "
				sSQL &= ", [CustomerPickupFlag] "
				sSQL &= ", [DestinationID] "
				sSQL &= ", [DestinationManAddress] "
				sSQL &= ", [DestinationName] "
				sSQL &= ", [DestinationAddressID] "
				sSQL &= ", [DestinationContactName] "
				sSQL &= ", [DestinationTelephoneNo] "
				sSQL &= ", [DestinationAreaID] "
				sSQL &= ", [DeliveryFlag] "
				sSQL &= ", [DeliveryDate] "
				sSQL &= ", [DeliveryTimeFrom] "
				sSQL &= ", [DeliveryTimeTo] "
				sSQL &= ", [WarehouseID] "
				sSQL &= ", [DispatchBinID] "
				sSQL &= ", [OperationalStatusID] "
				sSQL &= ", [FinancialStatusID] "
				sSQL &= ", [Instructions] "
				sSQL &= ", [OrderPrinted] "
				sSQL &= ", [DespatchDockedPrinted] "
				sSQL &= ", [AllowPartialBackorders] "
				sSQL &= ", [Operator] "
				sSQL &= ", [SubTotal] "
				sSQL &= ", [LocalSubTotal] "
				sSQL &= ", [TotalExtraCharges] "
				sSQL &= ", [LocalTotalExtraCharges] "
				sSQL &= ", [Tax] "
				sSQL &= ", [LocalTax] "
				sSQL &= ", [TotalAmount] "
				sSQL &= ", [LocalTotalAmount] "
				sSQL &= ", [ExciseDutyAmount] "
				sSQL &= ", [Notes] "
				sSQL &= ", [LastUpdated] "
				sSQL &= ", [LastUserID] "
				sSQL &= ", [ChargeZoneID] "
				sSQL &= ", [DeliveryRunID] "
				sSQL &= ", [ConsignmentReference] "
				sSQL &= ", [DateEntered] "
				sSQL &= ", [EnteredByID] "
				sSQL &= ", [SalesmanID] "
				sSQL &= ", [SalesAreaID] "
				sSQL &= ", [TaxExemptFlag]"
				sSQL &= ", [TaxExempt]"
				sSQL &= ", [CarrierID] "
				sSQL &= ", [IsDirectInvoice] "
				sSQL &= ", [IsCreditNote] "
				sSQL &= ", [CreditStock] "
				sSQL &= ", [CreditInvoiceID] "
				sSQL &= ", [CreditReasonID] "
				sSQL &= ", [DespatchDate] "
				sSQL &= ", [InvoiceDate] "
				sSQL &= ", [TaxTypeID] "
				sSQL &= ", [DeliveryRequired] "
				sSQL &= ", [SalesOrderID] "
				sSQL &= ", [NumField1] "
				sSQL &= ", [NumField2] "
				sSQL &= ", [TextField1] "
				sSQL &= ", [TextField2] "
				sSQL &= ", [TextField3] "
				sSQL &= ", [FlagField1] "
				sSQL &= ", [FlagField2] "
				sSQL &= ", [SubcontractorID] "
				sSQL &= ", [TransportModeID] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				' This refers to the variable declared earlier in the same batch, not a literal,
				' so the number is generated on the server.
				sSQL &= "  @OrderNo " '  [OrderNo]
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.BackOrderNo) ' [BackOrderNo]
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(typSalesOrder.OrderDate) ' [OrderDate]
				sSQL &= ", " & typSalesOrder.CustomerID ' [CustomerID]
				sSQL &= ", " & typSalesOrder.ProspectID ' [ProspectID]
				sSQL &= ", " & typSalesOrder.EmployeeID ' [EmployeeID]
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.CustomerReference) ' [CustomerReference]
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.Reference) ' [Reference]
				sSQL &= ", " & typSalesOrder.CustomerPickupFlag ' [CustomerPickupFlag]
				sSQL &= ", " & typSalesOrder.DestinationID ' [DestinationID]
				sSQL &= ", " & typSalesOrder.DestinationManAddress ' [DestinationManAddress]
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.DestinationName) ' [DestinationName]
				sSQL &= ", " & typSalesOrder.DestinationAddressID ' [DestinationAddressID]
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.DestinationContactName) ' [DestinationContactName]
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.DestinationTelephoneNo) ' [DestinationTelephoneNo]
				sSQL &= ", " & typSalesOrder.DestinationAreaID ' [DestinationAreaID]
				sSQL &= ", " & typSalesOrder.DeliveryFlag ' [DeliveryFlag]
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(typSalesOrder.DeliveryDate) ' [DeliveryDate]
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(typSalesOrder.DeliveryTimeFrom) ' [DeliveryTimeFrom]
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(typSalesOrder.DeliveryTimeTo) ' [DeliveryTimeTo]
				sSQL &= ", " & typSalesOrder.WarehouseID ' [WarehouseID]
				sSQL &= ", " & typSalesOrder.DispatchBinID ' [DispatchBinID]
				sSQL &= ", " & typSalesOrder.OperationalStatusID ' [OperationalStatusID]
				sSQL &= ", " & typSalesOrder.FinancialStatusID ' [FinancialStatusID]
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.Instructions) ' [Instructions]
				sSQL &= ", " & typSalesOrder.OrderPrinted ' [OrderPrinted]
				sSQL &= ", " & typSalesOrder.DespatchDockedPrinted ' [DespatchDockedPrinted]
				sSQL &= ", " & typSalesOrder.AllowPartialBackorders ' [AllowPartialBackorders]
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.Operator) ' [Operator]
				sSQL &= ", " & typSalesOrder.SubTotal ' [SubTotal]
				sSQL &= ", " & typSalesOrder.LocalSubTotal ' [LocalSubTotal]
				sSQL &= ", " & typSalesOrder.TotalExtraCharges ' [TotalExtraCharges]
				sSQL &= ", " & typSalesOrder.LocalTotalExtraCharges ' [LocalTotalExtraCharges]
				sSQL &= ", " & typSalesOrder.Tax ' [Tax]
				sSQL &= ", " & typSalesOrder.LocalTax ' [LocalTax]
				sSQL &= ", " & typSalesOrder.TotalAmount ' [TotalAmount]
				sSQL &= ", " & typSalesOrder.LocalTotalAmount ' [LocalTotalAmount]
				sSQL &= ", " & typSalesOrder.ExciseDutyAmount ' [ExciseDutyAmount]
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.Notes) ' [Notes]
				' LastUpdated and DateEntered take the server's clock, not any value held on the
				' object.
				sSQL &= ", getdate() "  ' [LastUpdated]
				sSQL &= ", " & typSalesOrder.LastUserID ' [LastUserID]
				sSQL &= ", " & typSalesOrder.ChargeZoneID ' [ChargeZoneID]
				sSQL &= ", " & typSalesOrder.DeliveryRunID ' [DeliveryRunID]
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.ConsignmentReference) ' [ConsignmentReference]
				sSQL &= ", GetDate() " ' [DateEntered]
				sSQL &= ", " & typSalesOrder.EnteredByID ' [EnteredByID]
				sSQL &= ", " & typSalesOrder.SalesmanID ' [SalesmanID]
				sSQL &= ", " & typSalesOrder.SalesAreaID ' [SalesAreaID]
				sSQL &= ", " & typSalesOrder.TaxExemptFlag ' [TaxExemptFlag]
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.TaxExempt) ' [TaxExempt]
				sSQL &= ", " & typSalesOrder.CarrierID ' [CarrierID]
				sSQL &= ", " & typSalesOrder.IsDirectInvoice ' [IsDirectInvoice]
				sSQL &= ", " & typSalesOrder.IsCreditNote ' [IsCreditNote]
				sSQL &= ", " & typSalesOrder.CreditStock ' [CreditStock]
				sSQL &= ", " & typSalesOrder.CreditInvoiceID ' [CreditInvoiceID]
				sSQL &= ", " & typSalesOrder.CreditReasonID ' [CreditReasonID]
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(typSalesOrder.DespatchDate) ' [DespatchDate]
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(typSalesOrder.InvoiceDate) ' [InvoiceDate]
				sSQL &= ", " & typSalesOrder.TaxTypeID ' [TaxTypeID]
				sSQL &= ", " & typSalesOrder.DeliveryRequired ' [DeliveryRequired]
				sSQL &= ", " & typSalesOrder.SalesOrderID ' [SalesOrderID]
				sSQL &= ", " & typSalesOrder.NumField1
				sSQL &= ", " & typSalesOrder.NumField2
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.TextField1)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.TextField2)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSalesOrder.TextField3)
				sSQL &= ", " & typSalesOrder.FlagField1
				sSQL &= ", " & typSalesOrder.FlagField2
				sSQL &= ", " & typSalesOrder.SubcontractorID ' [SubcontractorID]
				sSQL &= ", " & typSalesOrder.TransportModeID ' [TransportModeID]
				sSQL &= " ) "
			End With

		Catch ex As Exception
			' On failure the caller receives a call to the LogCriticalError procedure carrying the
			' method name, in place of a half-built INSERT. Executing it therefore logs the error
			' instead of inserting a row.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Returns the SQL statement to update a sales order record
	''' </summary>
	''' <param name="typSalesOrder">The updated sales order attributes</param>
	''' <returns>SQL statement  </returns>
	''' <remarks></remarks>
	Public Shared Function GetSQL_Update_SalesOrder(typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typSalesOrder
				sSQL = " UPDATE [SalesOrder_Quote] "
				sSQL &= " SET "
				sSQL &= "  [OrderNo] = " & typConnection.dbcConnector.Str2SQL(.OrderNo)
				sSQL &= ", [BackOrderNo] = " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
				sSQL &= ", [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate)
				sSQL &= ", [CustomerID] = " & .CustomerID
				sSQL &= ", [ProspectID] = " & .ProspectID
				sSQL &= ", [EmployeeID] = " & .EmployeeID
				sSQL &= ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
				sSQL &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
				sSQL &= ", [CustomerPickupFlag] = " & .CustomerPickupFlag
				sSQL &= ", [DestinationID] = " & .DestinationID
				sSQL &= ", [DestinationManAddress] = " & .DestinationManAddress
				sSQL &= ", [DestinationName] = " & typConnection.dbcConnector.Str2SQL(.DestinationName)
				sSQL &= ", [DestinationAddressID] = " & .DestinationAddressID
				sSQL &= ", [DestinationContactName] = " & typConnection.dbcConnector.Str2SQL(.DestinationContactName)
				sSQL &= ", [DestinationTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.DestinationTelephoneNo)
				sSQL &= ", [DestinationAreaID] = " & .DestinationAreaID
				sSQL &= ", [DeliveryFlag] = " & .DeliveryFlag
				sSQL &= ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
				sSQL &= ", [DeliveryTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
				sSQL &= ", [DeliveryTimeTo] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
				sSQL &= ", [WarehouseID] = " & .WarehouseID
				sSQL &= ", [DispatchBinID] = " & .DispatchBinID
				sSQL &= ", [OperationalStatusID] = " & .OperationalStatusID
				sSQL &= ", [FinancialStatusID] = " & .FinancialStatusID
				sSQL &= ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)
				sSQL &= ", [OrderPrinted] = " & .OrderPrinted
				sSQL &= ", [DespatchDockedPrinted] = " & .DespatchDockedPrinted
				sSQL &= ", [AllowPartialBackorders] = " & .AllowPartialBackorders
				sSQL &= ", [Operator] = " & typConnection.dbcConnector.Str2SQL(.Operator)
				sSQL &= ", [SubTotal] = " & .SubTotal
				sSQL &= ", [LocalSubTotal] = " & .LocalSubTotal
				sSQL &= ", [TotalExtraCharges] = " & .TotalExtraCharges
				sSQL &= ", [LocalTotalExtraCharges] = " & .LocalTotalExtraCharges
				sSQL &= ", [Tax] = " & .Tax
				sSQL &= ", [LocalTax] = " & .LocalTax
				sSQL &= ", [TotalAmount] = " & .TotalAmount
				sSQL &= ", [LocalTotalAmount] = " & .LocalTotalAmount
				sSQL &= ", [ExciseDutyAmount] = " & .ExciseDutyAmount
				sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
				sSQL &= ", [LastUpdated] = getdate() "
				sSQL &= ", [LastUserID] = " & .LastUserID
				sSQL &= ", [ChargeZoneID] = " & .ChargeZoneID
				sSQL &= ", [DeliveryRunID] = " & .DeliveryRunID
				sSQL &= ", [ConsignmentReference] = " & typConnection.dbcConnector.Str2SQL(.ConsignmentReference)
				sSQL &= ", [EnteredByID] = " & .EnteredByID
				sSQL &= ", [SalesmanID] = " & .SalesmanID
				sSQL &= ", [SalesAreaID] = " & .SalesAreaID
				sSQL &= ", [TaxExemptFlag]  = " & .TaxExemptFlag
				sSQL &= ", [TaxExempt] = " & typConnection.dbcConnector.Str2SQL(.TaxExempt)
				sSQL &= ", [CarrierID] = " & .CarrierID
				sSQL &= ", [IsDirectInvoice] = " & .IsDirectInvoice
				sSQL &= ", [IsCreditNote] = " & .IsCreditNote
				sSQL &= ", [CreditStock] = " & .CreditStock
				sSQL &= ", [CreditInvoiceID] = " & .CreditInvoiceID
				sSQL &= ", [CreditReasonID] = " & .CreditReasonID
				sSQL &= ", [DespatchDate] = " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
				sSQL &= ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
				sSQL &= ", [TaxTypeID] = " & .TaxTypeID
				sSQL &= ", [DeliveryRequired] = " & .DeliveryRequired
				sSQL &= ", [SalesOrderID] = " & .SalesOrderID
				sSQL &= ", [NumField1] = " & .NumField1
				sSQL &= ", [NumField2] = " & .NumField2
				sSQL &= ", [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1)
				sSQL &= ", [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2)
				sSQL &= ", [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3)
				sSQL &= ", [FlagField1] = " & .FlagField1
				sSQL &= ", [FlagField2] = " & .FlagField2
				sSQL &= ", [SubcontractorID] = " & .SubcontractorID
				sSQL &= ", [TransportModeID] = " & .TransportModeID
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				' The row is chosen by ID alone, so the object's ID must already hold the database
				' identity, as set by Populate_SalesOrder or InsertSalesOrder.
				sSQL &= typSalesOrder.ID
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Builds the SELECT that Populate_SalesOrder relies on. The list must include every column
	''' that method reads, InvoiceID among them, even though the insert never sets it. sCondition is
	''' appended directly after the FROM clause. It may carry WHERE and ORDER BY text, and an empty
	''' string returns every quote.
	''' </summary>
	Public Shared Function GetSQL_SalesOrder(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
		Dim sSQL As String = ""
		Try

			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [OrderNo] "
			sSQL &= ", [BackOrderNo] "
			sSQL &= ", [OrderDate] "
			sSQL &= ", [CustomerID] "
			sSQL &= ", [ProspectID] "
			sSQL &= ", [EmployeeID] "
			sSQL &= ", [CustomerReference] "
			sSQL &= ", [Reference] "
			sSQL &= ", [CustomerPickupFlag] "
			sSQL &= ", [DestinationID] "
			sSQL &= ", [DestinationManAddress] "
			sSQL &= ", [DestinationName] "
			sSQL &= ", [DestinationAddressID] "
			sSQL &= ", [DestinationContactName] "
			sSQL &= ", [DestinationTelephoneNo] "
			sSQL &= ", [DestinationAreaID] "
			sSQL &= ", [DeliveryFlag] "
			sSQL &= ", [DeliveryDate] "
			sSQL &= ", [DeliveryTimeFrom] "
			sSQL &= ", [DeliveryTimeTo] "
			sSQL &= ", [WarehouseID] "
			sSQL &= ", [DispatchBinID] "
			sSQL &= ", [OperationalStatusID] "
			sSQL &= ", [FinancialStatusID] "
			sSQL &= ", [Instructions] "
			sSQL &= ", [OrderPrinted] "
			sSQL &= ", [DespatchDockedPrinted] "
			sSQL &= ", [AllowPartialBackorders] "
			sSQL &= ", [Operator] "
			sSQL &= ", [SubTotal] "
			sSQL &= ", [LocalSubTotal] "
			sSQL &= ", [TotalExtraCharges] "
			sSQL &= ", [LocalTotalExtraCharges] "
			sSQL &= ", [Tax] "
			sSQL &= ", [LocalTax] "
			sSQL &= ", [TotalAmount] "
			sSQL &= ", [LocalTotalAmount] "
			sSQL &= ", [ExciseDutyAmount] "
			sSQL &= ", [Notes] "
			sSQL &= ", [LastUpdated] "
			sSQL &= ", [LastUserID] "
			sSQL &= ", [ChargeZoneID] "
			sSQL &= ", [DeliveryRunID] "
			sSQL &= ", [ConsignmentReference] "
			sSQL &= ", [DateEntered] "
			sSQL &= ", [EnteredByID] "
			sSQL &= ", [SalesmanID] "
			sSQL &= ", [SalesAreaID] "
			sSQL &= ", [TaxExemptFlag] "
			sSQL &= ", [TaxExempt] "
			sSQL &= ", [InvoiceID] "
			sSQL &= ", [CarrierID] "
			sSQL &= ", [IsDirectInvoice] "
			sSQL &= ", [IsCreditNote] "
			sSQL &= ", [CreditStock] "
			sSQL &= ", [CreditInvoiceID] "
			sSQL &= ", [CreditReasonID] "
			sSQL &= ", [DespatchDate] "
			sSQL &= ", [InvoiceDate] "
			sSQL &= ", [TaxTypeID] "
			sSQL &= ", [DeliveryRequired] "
			sSQL &= ", [SalesOrderID] "
			sSQL &= ", [NumField1] "
			sSQL &= ", [NumField2] "
			sSQL &= ", [TextField1] "
			sSQL &= ", [TextField2] "
			sSQL &= ", [TextField3] "
			sSQL &= ", [FlagField1] "
			sSQL &= ", [FlagField2] "
			sSQL &= ", [SubcontractorID] "
			sSQL &= ", [TransportModeID] "
			sSQL &= " FROM [SalesOrder_Quote] "
			sSQL &= sCondition

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function


	''' <summary>
	''' Returns the SQL statement to update the sales order financial status
	''' </summary>
	''' <param name="lSalesOrderID">Sales order ID</param>
	''' <param name="lStatusID">New status ID</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetSQL_Update_SalesOrderFinStatus(ByVal lSalesOrderID As Long, ByVal lStatusID As Long, ByVal lExistStatusID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try

			sSQL = " UPDATE SalesOrder_Quote SET FinancialStatusID = " & lStatusID
			sSQL &= " WHERE ID = " & lSalesOrderID
			sSQL &= " AND FinancialStatusID = " & lExistStatusID

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		GetSQL_Update_SalesOrderFinStatus = sSQL
	End Function

	''' <summary>
	''' Sets OrderPrinted to the YesNoType value's number. It runs through ExecSQL, outside any
	''' transaction opened by this class, so the change stands on its own even if a surrounding save
	''' later rolls back. The return value is the ExecSQL result, or False on an exception.
	''' </summary>
	Public Shared Function UpdateOrderPrintedFlag(ByVal lSalesOrderID As Long, ByVal ynYesNo As YesNoType, ByVal typConnection As clsConnectionVars) As Boolean
		Dim fOK As Boolean
		Dim sSQL As String
		Try

			sSQL = ""
			sSQL = "UPDATE SalesOrder_Quote SET "
			sSQL &= " OrderPrinted = " & ynYesNo
			sSQL &= " WHERE ID = " & lSalesOrderID

			fOK = typConnection.dbcConnector.ExecSQL(sSQL)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			fOK = False
		End Try
		UpdateOrderPrintedFlag = fOK

	End Function

	''' <summary>
	''' Resolves a quote for a lookup text box. A search by ID runs a plain SELECT of the ID and the
	''' combined OrderNo-BackOrderNo text. Other searches wrap that SELECT in a derived table and
	''' filter on the combined text. A match must be unique: on success, lID and sCode receive the
	''' row's values, sDescription is cleared, and the method returns True. No row, more than one
	''' row, or an error returns False and leaves the ByRef arguments as they were.
	''' </summary>
	Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
		Dim sSQL As String = ""
		Dim dsData As DataSet
		Try

			If eSearch <> eSearchField.ID Then
				' TOP 2 is enough to tell a unique match from an ambiguous one without reading
				' every matching row.
				sSQL &= " SELECT TOP 2 * FROM ("
			End If
			sSQL &= " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [OrderNo] + '-' + [BackOrderNo] AS [OrderNo] "
			sSQL &= " FROM "
			sSQL &= "   [SalesOrder_Quote] "

			Select Case eSearch

				Case eSearchField.ID
					sSQL &= " WHERE [SalesOrder_Quote].[ID] = " & lID

				Case Else
					' The derived table keeps the name SalesOrder_Quote, and the outer WHERE sees
					' OrderNo as the combined value. A code search must therefore supply the full
					' display form, such as "1234-00", not the bare order number.
					sSQL &= " ) As [SalesOrder_Quote] "
					sSQL &= " WHERE "
					Select Case eSearch
						Case eSearchField.Code
							sSQL &= " [OrderNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
						Case eSearchField.Description
							' Nothing

					End Select

			End Select

			dsData = chlHandler.DatabaseObject.GetDataSet(sSQL)
			Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsData)
				Case TrueFalseErrorType.Error
					chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
					GetDetails = False

				Case TrueFalseErrorType.True
					GetDetails = False

				Case TrueFalseErrorType.False
					' A second row means the entered code matches more than one quote. That counts
					' as no result, so nothing is written back.
					If dsData.Tables(0).Rows.Count > 1 Then
						GetDetails = False
					Else
						sCode = dsData.Tables(0).Rows(0)("OrderNo")
						sDescription = ""
						lID = dsData.Tables(0).Rows(0)("ID")
						GetDetails = True
					End If

			End Select

		Catch ex As Exception

			chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			GetDetails = False
		End Try

	End Function

	''' <summary>
	''' Cancels a quote, but only one that is not already cancelled and whose financial status is
	''' Priced. Each refusal shows its own multilingual message and returns False. On success, both
	''' the operational and financial statuses are set to their cancelled IDs in one UPDATE. This
	''' method always opens and ends its own transaction, and it has no bWithinTxn option.
	''' </summary>
	Public Shared Function CancelSalesOrder(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String = ""
		Dim fOK As Boolean
		Try

			' The status IDs are found through the enum value stored in NumField1 of the parameter
			' rows. All three are loaded together, guarded by the first field only, so they are
			' fetched at most once while that ID stays nonzero.
			If _lCancelledOpStatusID = 0 Then
				_lCancelledOpStatusID = typConnection.prmParameters.GetParamID("SALES_ORDER_PHYSICAL_STATUS", SearchParam_Types.NumField1, eSalesOrdPhysicalStatus.Cancelled, SearchParam_SortByTypes.ID)
				_lCancelledFinStatusID = typConnection.prmParameters.GetParamID("SALES_ORDER_FINANCIAL_STATUS", SearchParam_Types.NumField1, eSalesOrdFinancialStatus.Cancelled, SearchParam_SortByTypes.ID)
				_lPricedFinStatusID = typConnection.prmParameters.GetParamID("SALES_ORDER_FINANCIAL_STATUS", SearchParam_Types.NumField1, eSalesOrdFinancialStatus.Priced, SearchParam_SortByTypes.ID)
			End If

			'Check that it is valid to set this sales order as status cancelled 

			'Get data for selected order (1 item) into dataset
			sSQL = GetSQL_SalesOrder(typConnection, " WHERE ID = " & lSalesOrderID)
			' An unknown ID yields a blank order whose FinancialStatusID is 0. Unless the Priced
			' status ID is itself 0, that fails the Priced check below and shows the second
			' message.
			Dim typSalesOrder As cls_SalesOrder = Populate_SalesOrder(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

			If typSalesOrder.OperationalStatusID = _lCancelledOpStatusID Then
				typConnection.chlHandler.MLMsg_Handler("CancelSalesOrder_1", MsgBoxStyle.Exclamation)
				CancelSalesOrder = False
				Exit Function
			End If

			If typSalesOrder.FinancialStatusID <> _lPricedFinStatusID Then
				typConnection.chlHandler.MLMsg_Handler("CancelSalesOrder_2", MsgBoxStyle.Exclamation)
				CancelSalesOrder = False
				Exit Function
			End If

			' If the transaction cannot be started, the method returns False at once, with no
			' message and no rollback.
			If Not typConnection.dbcConnector.BeginTransaction() Then Return False
			sSQL = " UPDATE SalesOrder_Quote "
			sSQL &= " SET OperationalStatusID = " & _lCancelledOpStatusID
			sSQL &= ", FinancialStatusID = " & _lCancelledFinStatusID
			sSQL &= " WHERE ID = " & lSalesOrderID
			fOK = typConnection.dbcConnector.ExecTransaction(sSQL)
			If fOK Then
				fOK = typConnection.dbcConnector.CommitTransaction()
			End If

			' Any failure of the UPDATE or the commit rolls back, and the connector's stored
			' exception is reported when there is one.
			If Not fOK Then
				typConnection.dbcConnector.RollbackTransaction()
				If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				End If
			End If
			Return fOK

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			' Exceptions are reported before the rollback, and the method then returns the fOK
			' value reached so far.
			typConnection.dbcConnector.RollbackTransaction()
		End Try

		Return fOK

	End Function


	''' <summary>
	''' Turns a loaded quote into a new, unsaved sales order object and does not write anything to
	''' the database. The clone gets the given confirmed operational status, records the quote's ID
	''' in QuoteID and the quote's order number in Reference, and is marked as not printed. The
	''' quote object itself is not changed.
	''' </summary>
	Public Shared Function GetSalesOrderFromSalesQuote(typSalesQuote As cls_SalesOrder, ByVal lPhysicalStatusID_Confirmed As Long, ByVal typConnection As clsConnectionVars) As cls_SalesOrder
		Dim typSalesOrder As New cls_SalesOrder

		Try
			' Copy Sales Quote to Sales Order
			typSalesOrder = typSalesQuote.Clone(typConnection)

			With typSalesOrder
				.OperationalStatusID = lPhysicalStatusID_Confirmed

				' Set the quote ID
				.QuoteID = typSalesQuote.ID
				.Reference = typSalesQuote.OrderNo
				.OrderPrinted = 0

				' Lines
				Dim l As Integer
				' Each copied line has its ID and _OrigProductID set to 0 and its warehouse set to
				' the header's, so the lines no longer point at the quote's stored line rows. An
				' empty line array skips the loop.
				For l = 0 To .SalesOrderLines.Length - 1
					With .SalesOrderLines(l)
						.ID = 0
						._OrigProductID = 0
						.WarehouseID = typSalesOrder.WarehouseID
					End With
				Next

			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		GetSalesOrderFromSalesQuote = typSalesOrder

	End Function

	''' <summary>
	''' Loads a complete quote. It first gets the header with its address, party, warehouse flags
	''' and fleet, then the lines read by the header's ID, then the extra charges filled into the
	''' same object. If the ID matches no row, the header is blank with ID 0, and the lines and
	''' charges are requested for ID 0. On an exception, the caller receives a blank object.
	''' </summary>
	Public Shared Function GetSalesOrderDetail(lSalesOrderID As Long, typConnection As clsConnectionVars) As cls_SalesOrder
		Dim typ As New cls_SalesOrder
		Try

			Dim typDetail As cls_SalesOrder = GetSalesOrder(lSalesOrderID, typConnection)
			typDetail.SalesOrderLines = clsSalesOrderLine_Quote.GetSalesOrderLines(typDetail.ID, typConnection)
			clsSalesOrderExtraCharge_Quote.GetSalesOrderExtraCharges(typDetail, typConnection)
			typ = typDetail

			Return typ

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typ
	End Function

End Class
