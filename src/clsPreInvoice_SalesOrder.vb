' Builds an invoice record from a sales order and writes it to the database, either as a new
' invoice with a newly generated number or by filling a header whose number was reserved earlier.
' ReserveProFormaInvoiceNumber inserts a bare reserved header and stores its ID on the order as
' ProFormaInvoiceID. CreateSalesOrderInvoice loads the order if needed and maps it through
' GetSalesOrderInvoice. It then updates that reserved header or inserts a new one, inserts the
' lines and sublines, and marks the order invoiced. Lookup IDs are cached in shared fields on
' first use, and both writers run inside one transaction, either their own or one the caller
' already opened.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports System.Windows.Forms

''' <summary>
''' Has no instance state; every member is Shared, so the cached IDs below are common to all callers
''' for the life of the process.
''' </summary>
Public Class clsPreInvoice_SalesOrder


	''' <summary>
	''' Parameter IDs cached by InitialiseVariables, where zero means not yet loaded; only
	''' _lInvoiceTypeID decides whether all four are loaded again.
	''' </summary>
	Private Shared _lInvoiceTypeID As Long
	Private Shared _lCreditNoteTypeID As Long
	Private Shared _lSalesInvoiceTypeID As Long
	''' <summary>
	''' Loaded separately, on first use, by CreateSalesOrderInvoice and written to the order once
	''' invoicing succeeds.
	''' </summary>
	Private Shared _lInvoicedStatusID As Long
	''' <summary>
	''' Translation text placed in TextField4 of each extra-charge line; it is looked up again on
	''' each call while it is still empty.
	''' </summary>
	Private Shared _sExtraCharge As String
	''' <summary>
	''' Matched against each extra charge's ChargeID to pick the one charge whose description
	''' receives the summed excise.
	''' </summary>
	Private Shared _lExciseDutyID As Long

	''' <summary>
	''' Get a pre-invoice structure for a specific sales order
	''' </summary>
	''' <param name="typSalesOrder">IN - the sales order that the pre invoice will be generated from</param>
	''' <param name="typConnection">IN - Connection variables</param>
	Public Shared Function GetSalesOrderInvoice(ByVal typSalesOrder As cls_SalesOrder, typConnection As clsConnectionVars) As cls_FMS_InvoiceHeader
		' Any exception goes to the error handler and the function then returns Nothing, so
		' callers get either a complete header or Nothing.
		Try
			Dim l As Integer
			Dim m As Integer
			Dim o As Integer
			' Running total of ExciseUnit over the lines that are not marked deleted, used later
			' in the excise-duty charge description.
			Dim dInvoiceTotalExciseDuty As Decimal

			' Must run before the header is filled, since Type_InvCred and NumField10 read the
			' cached IDs.
			InitialiseVariables(typConnection)

			If _sExtraCharge = "" Then _sExtraCharge = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Extra Charge", SearchParam_SortByTypes.Description)

			Dim typInvoice As New cls_FMS_InvoiceHeader
			Dim sChargeZone As String = ""
			Dim sChargeZoneDesc As String = ""
			Dim sAreaDesc As String = ""

			Dim clsAreas As New clsChargeZone
			' GetDetails is given the charge-zone ID together with the locals that later go into
			' TextField2 and TextField3.
			clsAreas.GetDetails(typSalesOrder.ChargeZoneID, sChargeZone, sChargeZoneDesc, "", "", eSearchField.ID, typConnection.chlHandler)

			Dim clsArea As New clsPickupDeliveryArea
			clsArea.GetDetails(typSalesOrder.DestinationAreaID, sAreaDesc, "", "", "", eSearchField.ID, typConnection.chlHandler)

			With typInvoice
				' Credit notes get the credit-note type and keep the ID of the invoice they
				' credit; any other order gets the plain invoice type.
				If typSalesOrder.IsCreditNote = YesNoType.Yes Then
					.Type_InvCred = _lCreditNoteTypeID
					.CreditNotesInvoiceID = typSalesOrder.CreditInvoiceID
				Else
					.Type_InvCred = _lInvoiceTypeID
				End If

				.CustID = typSalesOrder.CustomerID
				.CustCode = typSalesOrder.Customer.DebtorNo
				.CustName = typSalesOrder.Customer.DebtorName
				.CustContact = typSalesOrder.Customer.OperationalContactPerson
				.CustAddrID = typSalesOrder.Customer.PostalAddressID

				.ReceiverID = typSalesOrder.DestinationID
				.ReceiverAddrID = typSalesOrder.DestinationAddressID
				' Truncated to 50 characters; the instructions are cut to 500 and the line
				' descriptions to 100 below.
				.ReceiverCode = Left(typSalesOrder.DestinationName, 50)

				.TotalAmount = typSalesOrder.TotalAmount
				.TotalTax = typSalesOrder.Tax
				.SubTotal = typSalesOrder.SubTotal
				.TotalExtras = typSalesOrder.TotalExtraCharges
				.ConsolidateInv = YesNoType.No

				.Notes = typSalesOrder.Notes
				.LanguageID = typConnection.chlHandler.Language.CurrentLanguageID

				' Credit notes show the bare order number, while other orders append the
				' back-order number. For example, OrderNo SO100 with BackOrderNo 2 gives SO100-2.
				If typSalesOrder.IsCreditNote Then
					.TextField1 = typSalesOrder.OrderNo
				Else
					.TextField1 = typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo
				End If
				.TextField2 = sChargeZone
				.TextField3 = sChargeZoneDesc
				.TextField4 = sAreaDesc
				.TextField5 = typSalesOrder.CustomerReference
				.TextField6 = typSalesOrder.Reference
				.TextField7 = typSalesOrder.ConsignmentReference
				.TextField11 = Left(typSalesOrder.Instructions, 500)
				.TextField13 = typSalesOrder.CustomerReference

				' NumField1 ties the invoice header back to its sales order;
				' ReserveProFormaInvoiceNumber fills the same slot.
				.NumField1 = typSalesOrder.ID
				.NumField2 = typSalesOrder.SalesmanID
				.NumField3 = typSalesOrder.WarehouseID
				.NumField4 = typSalesOrder.ExciseDutyAmount
				.NumField5 = typSalesOrder.DeliveryRunID
				.NumField6 = typSalesOrder.DestinationAreaID
				.NumField7 = typSalesOrder.DispatchBinID
				.NumField8 = typSalesOrder.CarrierID
				.NumField9 = typSalesOrder.IsDirectInvoice
				.NumField10 = _lSalesInvoiceTypeID

				.DateField1 = typSalesOrder.InvoiceDate
				.DateField2 = typSalesOrder.DespatchDate
				.DateField3 = typSalesOrder.OrderDate

				.ExchangeRate = typSalesOrder.ExchangeRate
				.CurrencyID = typSalesOrder.CurrencyID
				'Row Sizes for invoice lines
				ReDim .InvoiceLines(-1)

				'Add detail lines
				For l = 0 To typSalesOrder.SalesOrderLines.Length - 1
					With typSalesOrder.SalesOrderLines(l)
						' Deleted lines are skipped entirely: they add no invoice line and no
						' excise to the total.
						If Not (._IsDeleted) Then
							' InvoiceLines was reset to a zero-length array, so UBound is -1
							' before the first line and this grow-by-one places the first line at
							' index 0.
							ReDim Preserve typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines) + 1)
							dInvoiceTotalExciseDuty += .ExciseUnit


							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)) = New cls_FMS_InvoiceLines
							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).TextField1 = ._ProductCode
							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).TextField2 = Left(._ProductDesc, 100)
							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).TextField3 = ._ProductUOMCode
							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).TextField4 = .LineNumber


							' The excise code is shown only when the line's excise rate is
							' positive; otherwise the field is blanked.
							If .ExciseRate > 0 Then typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).TextField5 = ._ExciseCode Else typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).TextField5 = "" 'excise code & description

							' A zero pack size skips the pack text, which also avoids a division
							' by zero. For example, 24 shipped in packs of 6 gives the rounded
							' quotient of 24 / 6, then " x 6 " and the unit code.
							If ._PackSize <> 0 Then
								'Quantity in Pack sizes
								Dim sQtyInPacks As String = CStr(gcmlFunction.RoundNumber(.QtyShipped / ._PackSize, -1)) & " x "
								sQtyInPacks = sQtyInPacks & CStr(._PackSize) & " " & ._ProductUOMCode

								typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).TextField6 = sQtyInPacks
							End If

							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).NumField1 = .LineTotal
							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).NumField2 = .Tax
							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).NumField3 = .LineExtension
							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).NumField4 = .QtyShipped
							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).NumField5 = .UnitPrice
							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).NumField6 = .DiscountAmount
							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).NumField7 = .QtyOrdered
							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).NumField8 = .TaxID
							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).NumField9 = .ProductID

							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).NumField10 = .BackOrderQty

							typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).Notes = .Comment

							' Each line's sublines start as an empty array, so loops over
							' InvoiceSublines.Length work even when no batch detail qualifies.
							ReDim typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).InvoiceSublines(-1)

							For o = 0 To .BatchDetailLines.Count - 1
								' The next subline index is the current length, so the array grows
								' only for batch details that pass the check below.
								Dim lSubline As Integer = typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).InvoiceSublines.Length

								' Batch details without serial/batch text produce no subline.
								If .BatchDetailLines(o).SerialBatch <> "" Then
									ReDim Preserve typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).InvoiceSublines(lSubline)
									Dim typSubline As New cls_FMS_InvoiceSublines


									typSubline.NumField1 = .BatchDetailLines(o).QtyOrdered
									typSubline.NumField2 = .BatchDetailLines(o).QtyShipped
									typSubline.NumField3 = .BatchDetailLines(o).GradeID

									typSubline.TextField1 = .BatchDetailLines(o).SerialBatch
									typSubline.TextField2 = .BatchDetailLines(o)._GradeCode
									' The use-by and manufacture dates are stored as text
									' formatted by mlpProcessor using the DATE_Short format.
									typSubline.TextField3 = typConnection.mlpProcessor.FormatDate(.BatchDetailLines(o).UseByDate, "DATE_Short")
									typSubline.TextField4 = typConnection.mlpProcessor.FormatDate(.BatchDetailLines(o).MfgDate, "DATE_Short")

									typInvoice.InvoiceLines(UBound(typInvoice.InvoiceLines)).InvoiceSublines(lSubline) = typSubline
								End If
							Next o
						End If
					End With
				Next l

				' ######### SURCHARGES ##########

				' check if EXCLUDE_EXTRA_CHARGES
				If clsClientPreferences.GetClientPrefDefaultID("EXCLUDE_EXTRA_CHARGES", typConnection) <> clsYesNoVar.Yes(typConnection) Then
					'Add detail lines
					For l = 0 To typSalesOrder.SalesOrderExtraCharges.Length - 1
						' Reached only when the EXCLUDE_EXTRA_CHARGES preference is not Yes; each
						' charge with a non-zero total becomes another line after the product
						' lines.
						With typSalesOrder.SalesOrderExtraCharges(l)
							If .ChargeTotal <> 0 Then
								' m is the current length, which is the index of the slot that
								' ReDim Preserve adds.
								m = typInvoice.InvoiceLines.Length
								ReDim Preserve typInvoice.InvoiceLines(m)
								typInvoice.InvoiceLines(m) = New cls_FMS_InvoiceLines
								ReDim typInvoice.InvoiceLines(m).InvoiceSublines(-1)
								typInvoice.InvoiceLines(m).TextField4 = _sExtraCharge
								' Only the charge matching the cached excise-duty ID has %V1%
								' replaced by the summed excise, so excise units of 1.5 and 2.5
								' give a total of 4. A cached ID of zero never matches.
								If _lExciseDutyID > 0 And _lExciseDutyID = .ChargeID Then
									typInvoice.InvoiceLines(m).TextField2 = ._ChargeDesc.Replace("%V1%", CStr(dInvoiceTotalExciseDuty))
								Else
									typInvoice.InvoiceLines(m).TextField2 = ._ChargeDesc
								End If
								' Slots mirror the product lines. For example, ChargeTotal 100,
								' DiscAmount 10 and Tax 9 give NumField1 99, NumField3 90,
								' NumField5 100 and NumField6 10, with both quantity slots set to
								' 1.
								typInvoice.InvoiceLines(m).NumField1 = .ChargeTotal - .DiscAmount + .Tax
								typInvoice.InvoiceLines(m).NumField2 = .Tax
								typInvoice.InvoiceLines(m).NumField3 = .ChargeTotal - .DiscAmount
								typInvoice.InvoiceLines(m).NumField4 = 1
								typInvoice.InvoiceLines(m).NumField5 = .ChargeTotal
								typInvoice.InvoiceLines(m).NumField6 = .DiscAmount
								typInvoice.InvoiceLines(m).NumField7 = 1
								typInvoice.InvoiceLines(m).NumField8 = .ChargeTaxID
							End If
						End With
					Next l
				End If
			End With

			Return typInvoice
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Loads four parameter IDs into the shared cache in one pass, guarded only by _lInvoiceTypeID.
	''' Val turns each looked-up value into a number, so a lookup that yields nothing numeric leaves
	''' zero and the block runs again on the next call. Errors are reported, not thrown.
	''' </summary>
	Private Shared Sub InitialiseVariables(typConnection As clsConnectionVars)
		Try
			If _lInvoiceTypeID = 0 Then
				_lInvoiceTypeID = Val(typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.NumField1, eInvoiceRecordType.Invoice, SearchParam_SortByTypes.ID))
				_lCreditNoteTypeID = Val(typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.NumField1, eInvoiceRecordType.CreditNotes, SearchParam_SortByTypes.ID))
				_lSalesInvoiceTypeID = Val(typConnection.prmParameters.GetParamID("INVOICE_RUN_TYPE", SearchParam_Types.NumField1, eInvoiceRunType.SalesOrder, SearchParam_SortByTypes.ID))
				_lExciseDutyID = Val(typConnection.prmParameters.GetParamID("SALES_EXTRA_CHARGES", SearchParam_Types.NumField1, SalesExtraChargeType.ExciseDuty, SearchParam_SortByTypes.ID))
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Creates a (pre)invoice for a given sales order. If the sales order
	''' already has a reserved invoice number, then that invoice will be updated.
	''' Otherwise, a new invoice will be generated with a new invoice number.
	''' </summary>
	''' <param name="lSalesOrderID">Order ID to generate invoice for</param>
	''' <param name="typConnection">Connection objects</param>
	''' <param name="typSalesOrder">Sales order object (if already available)</param>
	''' <param name="bFromTransaction">Optional parameter - True if a transaction has already been started</param>
	''' <returns>True/false depending on outcome</returns>
	Public Shared Function CreateSalesOrderInvoice(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByRef typSalesOrder As cls_SalesOrder = Nothing, Optional bFromTransaction As Boolean = False) As Boolean
		' Errors are reported and, if this method owns the transaction, rolled back; the function
		' then returns False.
		Try
			Dim typInvoice As New cls_FMS_InvoiceHeader
			Dim sSQL As String = ""
			Dim bok As Boolean

			If _lInvoicedStatusID = 0 Then _lInvoicedStatusID = Val(typConnection.prmParameters.GetParamID("SALES_ORDER_FINANCIAL_STATUS", SearchParam_Types.NumField1, eSalesOrdFinancialStatus.invoiced, SearchParam_SortByTypes.ID))


			' Reloads the order when none is passed or the one passed has no ID; because
			' typSalesOrder is ByRef, the caller receives the loaded order.
			If typSalesOrder Is Nothing OrElse typSalesOrder.ID = 0 Then
				typSalesOrder = DBStructure.clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection, False)

				' An unknown order ID returns False without an error report.
				If typSalesOrder.ID = 0 Then Return False

				Dim dtSalesOrderLines As DataSet = DBStructure.clsSalesOrderLine.GetSalesOrderLinesDataset(typSalesOrder.ID, typConnection, False, False, False)
				Dim dsSalesOrderBatchDetails As DataSet = DBStructure.clsSalesOrderBatchDetail.GetSalesOrderBatchDetails(typSalesOrder, typConnection, False)
				Dim dsDSalesOrderExtraCharges As DataSet = clsSalesOrderExtraCharge.GetSalesOrderExtraCharges(typSalesOrder, typConnection)

				' An order with no lines is reported and rejected.
				If typConnection.dbcConnector.DatasetIsEmpty(dtSalesOrderLines) = TriState.True Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
				End If

				Dim l As Integer
				' Sized to the row count, so row l of the dataset fills SalesOrderLines(l).
				ReDim typSalesOrder.SalesOrderLines(dtSalesOrderLines.Tables.Item(0).Rows.Count - 1)

				For l = 0 To dtSalesOrderLines.Tables.Item(0).Rows.Count - 1
					Dim typSalesOrderLine As cls_SalesOrderLine = DBStructure.clsSalesOrderLine.Populate_SalesOrderLine(dtSalesOrderLines, l, typConnection, False)
					typSalesOrder.SalesOrderLines(l) = typSalesOrderLine

					Dim o As Integer
					Dim dvBatchView As DataView
					Dim typBatchDetail As cls_SalesOrderBatchDetail


					dvBatchView = New DataView(dsSalesOrderBatchDetails.Tables.Item(0))
					' Batch details for the whole order arrive in one dataset; the view filter
					' keeps only the rows of this line, selected by its ID.
					dvBatchView.RowFilter = "SalesOrderLineID = " & typSalesOrderLine.ID

					For o = 0 To dvBatchView.Count - 1
						typBatchDetail = DBStructure.clsSalesOrderBatchDetail.Populate_SalesOrderBatchDetail(dvBatchView, typConnection, o)
						typSalesOrder.SalesOrderLines(l).BatchDetailLines.Add(typBatchDetail)
					Next o
				Next l

				'ID, Charge ID, value
				clsSalesOrderExtraCharge.PopulateSalesOrderExtraCharges(dsDSalesOrderExtraCharges, typSalesOrder, typConnection)
			End If


			'If ProInvoice has not been reserved, then reserve it, otherwise update the existing invoice data
			typInvoice = GetSalesOrderInvoice(typSalesOrder, typConnection)

			' The invoice is built before any transaction starts. When bFromTransaction is True,
			' the caller's transaction is reused and committing or rolling back is left to the
			' caller.
			If bFromTransaction = False AndAlso typConnection.dbcConnector.BeginTransaction = False Then Return False
			' this can happen because the PI# is not created yet, but it needs to be reserved when selecting print in invoices_PI dialog => in this way we can update it
			If typSalesOrder.ProFormaInvoiceID > 0 Then
				' A reserved header already exists, so its ID and invoice number are kept and it
				' is overwritten with the full header in the Entered status, instead of generating
				' another number.
				Dim clsInvoices As New clsInvoiceHeader
				' retrieving invoice no in normal way
				typInvoice.ID = typSalesOrder.ProFormaInvoiceID
				clsInvoices.GetDetails(typInvoice.ID, typInvoice.InvoiceNo, "", "", "", eSearchField.ID, typConnection.chlHandler)

				typInvoice.StatusID = clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection)
				sSQL = clsInvoiceHeader.GetSQL_Update_FMS_InvoiceHeader(typInvoice, typConnection)

				bok = typConnection.dbcConnector.ExecTransaction(sSQL)
			Else
				' retrieving sales order no /prfx. 
				Dim sOrderNumberPrefix As String = clsWarehouse.GetOrderNumberPrefix_IfUsed(typSalesOrder.WarehouseID, typConnection)
				Dim sVarName As String = " @InvNo "
				' The number is generated inside the same SQL batch: @InvNo is declared, set from
				' the expression GenerateNumber returns, and then read by the insert. All three
				' parts must therefore go in one ExecTransaction call.
				sSQL = sSQL & "DECLARE " & sVarName & " AS Varchar(50) " & vbCrLf

				' A warehouse prefix, when used, is itself prefixed by the AUTO_NUMBER value of
				' the credit-note or invoice series; with no warehouse prefix, an empty prefix is
				' passed.
				If typSalesOrder.IsCreditNote Then
					If sOrderNumberPrefix <> "" Then sOrderNumberPrefix = clsParamVar.GetValue(typConnection, "AUTO_NUMBER", ReturnTypes.Code, "CREDIT_NOTES", ReturnTypes.Value, False, False) & sOrderNumberPrefix

					sSQL = sSQL & " SET " & sVarName & " = (" & clsCommonFunctions.GenerateNumber("CREDIT_NOTES", typConnection, sOrderNumberPrefix, "", False, "", 0, False) & ")"
				Else
					If sOrderNumberPrefix <> "" Then sOrderNumberPrefix = clsParamVar.GetValue(typConnection, "AUTO_NUMBER", ReturnTypes.Code, "INVOICE", ReturnTypes.Value, False, False) & sOrderNumberPrefix

					sSQL = sSQL & " SET " & sVarName & " = (" & clsCommonFunctions.GenerateNumber("INVOICE", typConnection, sOrderNumberPrefix, "", False, "", 0, False) & ")"
				End If

				sSQL = sSQL & clsInvoiceHeader.GetSQL_Insert_FMS_InvoiceHeader(typInvoice, typConnection, sVarName, -1)
				bok = typConnection.dbcConnector.ExecTransaction(sSQL)

				If bok Then
					' Identity is read right after the header insert, before the line inserts that
					' follow.
					typInvoice.ID = typConnection.dbcConnector.Identity

					typSalesOrder.InvoiceID = typInvoice.ID
				End If
			End If

			' bok is still False if the header statement failed, so no lines are written.
			If bok Then
				Dim k As Integer
				sSQL = ""

				'Insert the invoice lines and sublines
				For k = 0 To typInvoice.InvoiceLines.Length - 1
					' Each line is linked to the header ID from either branch and then inserted;
					' its own Identity is captured so its sublines can point to it.
					typInvoice.InvoiceLines(k).InvoiceHeaderID = typInvoice.ID

					sSQL = DBStructure.clsInvoiceLines.GetSQL_Insert_FMS_InvoiceLines(typInvoice.InvoiceLines(k), typConnection, "")
					bok = typConnection.dbcConnector.ExecTransaction(sSQL)

					If bok = False Then Exit For

					typInvoice.InvoiceLines(k).ID = typConnection.dbcConnector.Identity

					With typInvoice.InvoiceLines(k)
						Dim m As Integer

						For m = 0 To .InvoiceSublines.Length - 1
							.InvoiceSublines(m).InvoiceLineID = .ID

							sSQL = DBStructure.InvoiceSubline.GetSQL_Insert_FMS_InvoiceSublines(.InvoiceSublines(m), typConnection)
							bok = typConnection.dbcConnector.ExecTransaction(sSQL)

							If bok = False Then Exit For
						Next m
					End With

					' Exit For in the subline loop leaves only the inner loop, so this second
					' check stops the line loop too; the first failure ends all inserts.
					If bok = False Then Exit For
				Next k
			End If

			If bok Then
				With typSalesOrder
					' The order object and its SalesOrder row change the same way: they are linked
					' to the invoice, set to the invoiced status and cleared of the reservation.
					.InvoiceID = typInvoice.ID
					.FinancialStatusID = _lInvoicedStatusID
					.ProFormaInvoiceID = 0

					sSQL = " UPDATE SalesOrder SET InvoiceID = " & typInvoice.ID
					sSQL = sSQL & ", FinancialStatusID = " & _lInvoicedStatusID
					sSQL = sSQL & ", ProFormaInvoiceID = 0 "
					' The row is selected by lSalesOrderID, not typSalesOrder.ID, so a caller
					' passing an order object must also pass its matching ID.
					sSQL = sSQL & " WHERE ID = " & lSalesOrderID

					bok = typConnection.dbcConnector.ExecTransaction(sSQL)
				End With
			End If

			' With AUTO_UPDATE set to Yes, the invoice goes straight to GenerateInvoiceUpdate as a
			' one-row table of IDs, along with a new ProgressBar and Label that are placed on no
			' form.
			If bok And clsClientPreferences.GetClientPrefDefaultID("AUTO_UPDATE", typConnection) = clsYesNoVar.Yes(typConnection) Then
				Dim dtTable As DataTable = New DataTable("Table")
				dtTable.Columns.Add("ID", GetType(Long))
				Dim dtRow As DataRow = dtTable.NewRow()
				dtRow("ID") = typInvoice.ID
				dtTable.Rows.Add(dtRow)

				bok = DBStructure.clsInvoiceUpdate.GenerateInvoiceUpdate(dtTable, New ProgressBar, New Label, typConnection, True)
			End If

			' Only when this method opened the transaction does it commit, or roll back and report
			' the connector's stored error; otherwise it just returns bok.
			If bFromTransaction = False Then
				If bok Then bok = typConnection.dbcConnector.CommitTransaction

				If bok = False Then
					typConnection.dbcConnector.RollbackTransaction()
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				End If
			End If

			Return bok
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			If bFromTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
			Return False
		End Try
	End Function


	''' <summary>
	''' Creates a pro-invoice and reserves an invoice number for a given sales order.
	''' </summary>
	''' <param name="typSalesOrder">Sales order to generate invoice for</param>
	''' <param name="typConnection">Connection objects</param>
	Public Shared Function ReserveProFormaInvoiceNumber(ByVal typSalesOrder As cls_SalesOrder, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
		' Errors are reported and, unless the method is running in the caller's transaction,
		' rolled back; the result is then False.
		Try
			Dim sSQL As String = ""
			Dim typInvoice As New cls_FMS_InvoiceHeader
			Dim bok As Boolean

			InitialiseVariables(typConnection)
			With typInvoice
				' The reserved header carries only a type, the Reserved status, the order ID and
				' the run type. Its type is the invoice type even for credit notes, while the
				' number series below follows IsCreditNote. CreateSalesOrderInvoice later updates
				' this header from the full order.
				.Type_InvCred = _lInvoiceTypeID
				.StatusID = clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Reserved, typConnection)
				.NumField1 = typSalesOrder.ID
				.NumField10 = _lSalesInvoiceTypeID
			End With

			' START Transaction 
			If bWithinTxn = False Then bok = typConnection.dbcConnector.BeginTransaction Else bok = True

			' retrieving sales order no./prfx 
			Dim sOrderNumberPrefix As String = clsWarehouse.GetOrderNumberPrefix_IfUsed(typSalesOrder.WarehouseID, typConnection)
			' Uses the same single-batch numbering and series-prefix rule as
			' CreateSalesOrderInvoice.
			Dim sVarName As String = " @InvNo "
			sSQL = sSQL & "DECLARE " & sVarName & " AS Varchar(50) " & vbCrLf

			If typSalesOrder.IsCreditNote Then
				If sOrderNumberPrefix <> "" Then sOrderNumberPrefix = clsParamVar.GetValue(typConnection, "AUTO_NUMBER", ReturnTypes.Code, "CREDIT_NOTES", ReturnTypes.Value, False, False) & sOrderNumberPrefix

				sSQL = sSQL & " SET " & sVarName & " = (" & clsCommonFunctions.GenerateNumber("CREDIT_NOTES", typConnection, sOrderNumberPrefix, "", False, "", 0, False) & ")"
			Else
				If sOrderNumberPrefix <> "" Then sOrderNumberPrefix = clsParamVar.GetValue(typConnection, "AUTO_NUMBER", ReturnTypes.Code, "INVOICE", ReturnTypes.Value, False, False) & sOrderNumberPrefix

				sSQL = sSQL & " SET " & sVarName & " = (" & clsCommonFunctions.GenerateNumber("INVOICE", typConnection, sOrderNumberPrefix, "", False, "", 0, False) & ")"
			End If

			' This path passes the Reserved status to the insert, where the invoice path passes
			' -1.
			sSQL = sSQL & clsInvoiceHeader.GetSQL_Insert_FMS_InvoiceHeader(typInvoice, typConnection, sVarName, typInvoice.StatusID)

			' Nothing runs if BeginTransaction failed, because bok is then False; with bWithinTxn
			' set, bok starts True.
			If bok Then bok = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bok Then
				' The new ID is stored on the order object and its SalesOrder row, which sends a
				' later CreateSalesOrderInvoice down its update path.
				typInvoice.ID = typConnection.dbcConnector.Identity
				'retrieve the invoiceID for the insert
				typSalesOrder.ProFormaInvoiceID = typInvoice.ID

				sSQL = " UPDATE SalesOrder SET ProFormaInvoiceID = " & typInvoice.ID
				sSQL = sSQL & " WHERE ID = " & typSalesOrder.ID

				bok = typConnection.dbcConnector.ExecTransaction(sSQL)
			End If

			' Commits, or rolls back and reports, only a transaction this method began.
			If bWithinTxn = False Then
				If bok Then bok = typConnection.dbcConnector.CommitTransaction

				If bok = False Then
					typConnection.dbcConnector.RollbackTransaction()
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				End If
			End If

			Return bok
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
			Return False
		End Try
	End Function


End Class
