' Loads purchase orders into cls_PurchaseOrder objects and saves them back, with their addresses,
' lines, answers, extra charges, pallet tracking, cost updates and back orders. Reads go from the
' ID overload to the search-clause overload, which builds the SQL, populates the header and,
' unless only the header is wanted, adds customer, warehouse and both addresses. Writes run a
' fixed chain of saves inside one database transaction; each step runs only while a success flag
' stays True, and the end commits or rolls back. InsertPurchaseOrder and CreateBackOrder call each
' other, and the back-order insert joins the caller's transaction. Errors go to
' chlHandler.Err_Handler instead of being thrown, so callers get defaults such as an empty order,
' False, "" or -1.
Imports AdvancedTextBox
Imports DBConnector
Imports Newtonsoft.Json

Partial Public Class clsPurchaseOrder
	Implements iGetDetails

	Private Shared _lSundryTypeID As Long
	Private Shared _lLockTypeID As Long
	Private Shared _sLockTypeDesc As String
	''' <summary>
	''' Shared by all callers. UpdatePurchaseOrder and InsertPurchaseOrder set it to True when the
	''' SHOW_SUPPLIER_PRODUCT_PURCHASE_COSTS default equals the Yes value, and neither sets it back
	''' to False, so once True it stays True for the process.
	''' </summary>
	Private Shared _bShowSupplierProductCosts As Boolean = False
	''' <summary>
	''' INVENTORY_PRICING defaults, created on first need by the cost checks in UpdatePurchaseOrder
	''' and InsertPurchaseOrder and then reused by every later call.
	''' </summary>
	Private Shared _typINVDefaults As clsDefaultValueVar
	''' <summary>
	''' PURCHASE_ORDER defaults. Every constructor replaces it, and the shared save methods create
	''' it only if it is still Nothing, so shared calls work without any instance.
	''' </summary>
	Private Shared _typPODefaults As clsDefaultValueVar

	Private _bForecastOnly As Boolean
	Private _bReceivedOnly As Boolean
	Private _typConnection As clsConnectionVars
	''' <summary>
	''' Constructor.
	''' </summary>
	''' <remarks></remarks>
	Public Sub New(bForecastOnly As Boolean, typConnection As clsConnectionVars, Optional bReceivedOnly As Boolean = False)

		Try
			_bForecastOnly = bForecastOnly
            _bReceivedOnly = bReceivedOnly
			_typConnection = typConnection
			' The field is Shared, so constructing any instance reloads the PURCHASE_ORDER
			' defaults that all shared methods then read.
			_typPODefaults = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
		Catch ex As Exception
			' The error is logged, not rethrown, so the caller still gets an instance even if some
			' fields were never set.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
		End Try
	End Sub

	''' <summary>
	''' Returns a populated purchase order by using the ID passed in.
	''' </summary>
	''' <param name="lPurchaseOrderID"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetPurchaseOrder(lPurchaseOrderID As Long, typConnection As clsConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_PurchaseOrder
		' Returned unchanged if the lookup throws, so callers get an empty order rather than
		' Nothing.
		Dim typNewPurchaseOrder As New cls_PurchaseOrder

		Try
			' Builds the clause from the numeric ID and hands it to the search-clause overload;
			' for ID 42 the clause is " WHERE [ID] = 42".
			typNewPurchaseOrder = GetPurchaseOrder(" WHERE [ID] = " & lPurchaseOrderID, typConnection, bHeaderOnly)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
		End Try

		Return typNewPurchaseOrder

	End Function

    ''' <summary>
    ''' Populates the auto print instructions of the purchase order passed in. Returns true on success.
    ''' </summary>
    ''' <param name="typPurchaseOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPurchaseOrder_AutoPrintInstructions(ByRef typPurchaseOrder As cls_PurchaseOrder, typConnection As clsConnectionVars) As Boolean

        ' Stays False unless the whole query and loop finish without an exception.
        Dim bReturn As Boolean = False
        Dim sSQL As String
        Dim dsDataSet As DataSet
        Dim sInstruction As String

        Try
            sSQL = ""
            dsDataSet = New DataSet
            sInstruction = ""
            ' Both slots are cleared first, so instructions from an earlier call don't survive
            ' when no rows match.
            typPurchaseOrder._AutoPrintInstruction1 = ""
            typPurchaseOrder._AutoPrintInstruction2 = ""

            sSQL = "SELECT * FROM PurchaseOrderInstruction  "
            sSQL &= " WHERE Active = 1 AND IsAutoPrint = 1 "
            ' Warehouse 0 rows apply to every warehouse, so both general rows and rows for this
            ' order's warehouse are read.
            sSQL &= " AND (WarehouseID = 0 OR WarehouseID = " & typPurchaseOrder.WarehouseID & ") "
            ' WarehouseID descending puts this warehouse's rows before the warehouse 0 rows. Each
            ' slot keeps only the first instruction it gets, so a warehouse-specific instruction
            ' beats a general one at the same position. For warehouse 5 with position 1 rows for
            ' both 5 and 0, slot 1 gets the warehouse 5 text.
            sSQL &= " Order By WarehouseID Desc, PrintPosition, Sorting"

            dsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            For Each drDataRow As DataRow In dsDataSet.Tables(0).Rows
                ' Blank instructions are skipped so they can't claim a slot ahead of a later
                ' non-blank row.
                sInstruction = drDataRow("Instruction").trim
                If sInstruction = "" Then
                    Continue For
                End If
                'instruction can assign to either autoprint instruction 1 or autoprint instruction 2 based on printposition defined in purchaseorderinstruction table
                '1=Below the supplier address right hand side in PO2
                '2=under product codes
                If drDataRow("PrintPosition") < 2 Then
                    ' Positions below 2, including 0, fill slot 1 and position 2 fills slot 2.
                    ' Positions above 2 are ignored. A slot that already holds text keeps it, so
                    ' only the first row in query order counts.
                    If typPurchaseOrder._AutoPrintInstruction1.Trim = "" Then
                        typPurchaseOrder._AutoPrintInstruction1 = sInstruction
                    End If
                ElseIf drDataRow("PrintPosition") = 2 Then
                    If typPurchaseOrder._AutoPrintInstruction2.Trim = "" Then
                        typPurchaseOrder._AutoPrintInstruction2 = sInstruction
                    End If
                End If
            Next

            ' True even when no rows match; both slots then stay empty.
            bReturn = True

        Catch ex As Exception
            bReturn = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Returns a populated purchase order based on the search clause passed in.
    ''' </summary>
    ''' <param name="sSearchClause"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPurchaseOrder(sSearchClause As String, typConnection As clsConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_PurchaseOrder
		' Returned empty if building or loading fails, since the Catch below only logs.
		Dim typNewPurchaseOrder As New cls_PurchaseOrder
		Dim sSQL As String = ""

		Try
			'Get the purchase order.
			sSQL = GetSQL_PurchaseOrder(typConnection, sSearchClause)
			' The header comes from the dataset alone. The calls below each run their own extra
			' lookups against the IDs it sets.
			typNewPurchaseOrder = Populate_PurchaseOrder(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
			' bHeaderOnly skips the customer, warehouse and address lookups. It defaults to False
			' here but True in GetPurchaseOrderList.
			If Not bHeaderOnly Then
				PopulateCustomer(typNewPurchaseOrder, typConnection)
				PopulateWarehouse(typNewPurchaseOrder, typConnection)
				' GetAddress fills the supplier address object on the order from the stored
				' address ID. The next line does the same for the receiver.
				clsAddress.GetAddress(typConnection, typNewPurchaseOrder.SupplierAddressID, typNewPurchaseOrder.SupplierAddress)
				clsAddress.GetAddress(typConnection, typNewPurchaseOrder.ReceiverAddressID, typNewPurchaseOrder.ReceiverAddress)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
		End Try

		Return typNewPurchaseOrder

	End Function

	''' <summary>
	''' Returns a list of purchase orders populated based on the search clause passed in.
	''' </summary>
	''' <param name="sSearchClause"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetPurchaseOrderList(sSearchClause As String, typConnection As clsConnectionVars, Optional bHeaderOnly As Boolean = True) As List(Of cls_PurchaseOrder)
		' Any orders built before an exception stay in the list, so a failure part way returns a
		' partial list instead of nothing.
		Dim lstPurchaseOrders As New List(Of cls_PurchaseOrder)
		Dim typPurchaseOrder As cls_PurchaseOrder
		Dim sSQL As String = ""
		Dim dsDataSet As DataSet

		Try
			'Get the purchase order.
			sSQL = GetSQL_PurchaseOrder(typConnection, sSearchClause)
			' One query fetches every matching header row; each row then becomes its own order.
			dsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			For Each drDataRow As DataRow In dsDataSet.Tables(0).Rows
				' Passes the row's position so Populate_PurchaseOrder builds this order from its
				' own row of the shared dataset.
				typPurchaseOrder = Populate_PurchaseOrder(dsDataSet, typConnection, dsDataSet.Tables(0).Rows.IndexOf(drDataRow))
				' Lists default to headers only, so the four extra lookups per order run only when
				' the caller passes False.
				If Not bHeaderOnly Then
					PopulateCustomer(typPurchaseOrder, typConnection)
					PopulateWarehouse(typPurchaseOrder, typConnection)
					clsAddress.GetAddress(typConnection, typPurchaseOrder.SupplierAddressID, typPurchaseOrder.SupplierAddress)
					clsAddress.GetAddress(typConnection, typPurchaseOrder.ReceiverAddressID, typPurchaseOrder.ReceiverAddress)
				End If
				lstPurchaseOrders.Add(typPurchaseOrder)
			Next

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
		End Try

		Return lstPurchaseOrders

	End Function
    ''' <summary>
    ''' Gets the last update for the purchase order passed in.
    ''' </summary>
    ''' <param name="lOrderID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetOrderLastUpdated(lOrderID As Long, typConnection As clsConnectionVars) As Date
        ' Holds the default Date value if no row is found or the query fails, so callers must
        ' treat that value as "not found".
        Dim dLastUpdated As Date
        Dim sSQL As String = ""

        Try
            sSQL = ""
            sSQL = "SELECT LastUpdated FROM PurchaseOrder WHERE ID = " & lOrderID
            Dim dsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty answers three ways: Error, True (no rows) or False (at least one
            ' row).
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataSet)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                    Exit Select

                Case TrueFalseErrorType.False
                    ' A null LastUpdated makes this conversion throw; the Catch logs it and the
                    ' default date is returned.
                    dLastUpdated = dsDataSet.Tables(0).Rows(0)("LastUpdated")
                    Exit Select

                Case TrueFalseErrorType.True
                    'It doesn't exist, so just exit.
                    Exit Select


            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return dLastUpdated

    End Function

    ''' <summary>
    ''' Returns a populated purchase order by using the ID passed in, including its lines and extra charges.
    ''' </summary>
    ''' <param name="lPurchaseOrderID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPurchaseOrderDetails(lPurchaseOrderID As Long, typConnection As clsConnectionVars, Optional bIncludeBatches As Boolean = False) As cls_PurchaseOrder
        ' The ID overload and this method both start from the search-clause overload, but only
        ' this one adds lines and extra charges.
        Dim typNewPurchaseOrder As New cls_PurchaseOrder

        Try
            ' Loads the full header with customer, warehouse and addresses before the lines and
            ' charges are attached to the same object.
            typNewPurchaseOrder = GetPurchaseOrder(" WHERE [ID] = " & lPurchaseOrderID, typConnection, False)
            ' bIncludeBatches is passed through so batch details load only when asked.
            clsPurchaseOrderLine.PopulatePurchaseOrderLines(typNewPurchaseOrder, typConnection, bIncludeBatches)
            clsPurchaseOrderExtraCharges.PopulateExtraChargesLines(typNewPurchaseOrder, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return typNewPurchaseOrder

    End Function

	''' <summary>
	''' Returns the one bin location used by the order's batch details, or -1 when there is none,
	''' more than one, or an error.
	''' </summary>
	Public Shared Function GetOrderBinLocationID(lPurchaseOrderID As Long, typConnection As clsConnectionVars) As Long
		Dim lBinLocationID As Long
		Dim sSQL As String = ""

		Try
			sSQL = ""

			' DISTINCT makes many batch rows in the same bin count once, and the next line drops
			' bins of 0 or below. For bins 7, 7 and 0 the query yields one row and the method
			' returns 7; for bins 7 and 9 it yields two rows and returns -1.
			sSQL = "SELECT DISTINCT BinLocationID FROM PurchaseOrderBatchDetail WHERE PurchaseOrderID = " & lPurchaseOrderID
			sSQL &= " AND BinLocationID > 0 "
			Dim dsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataSet)

				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
					' An error also returns -1, so callers can't tell an error apart from "no
					' single bin".
					Return -1

				Case TrueFalseErrorType.False
					'Only interested in one bin location
                    If dsDataSet.Tables(0).Rows.Count > 1 Then
                        Return -1
                    Else
                        lBinLocationID = dsDataSet.Tables(0).Rows(0)("BinLocationID")
                        Return lBinLocationID
                    End If

				Case TrueFalseErrorType.True
					Return -1

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
		End Try

		' Reached only after an exception, since every Select branch returns.
		Return -1

	End Function

	''' <summary>
	''' Updates the purchase order passed in.
	''' </summary>
	''' <param name="typPurchaseOrder"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function UpdatePurchaseOrder(typPurchaseOrder As cls_PurchaseOrder, bEditingReceipted As Boolean, typConnection As clsConnectionVars) As Boolean

		' Starts False so a failed address save stops the chain. When bEditingReceipted skips the
		' address saves, it stays False until the header update sets it.
		Dim bSuccess As Boolean = False
		Dim sSQL As String = ""
		Dim bUpdateCost As Boolean
		Dim bIncludeFreightInProductCost As Boolean
		Dim eCostUpdateMethod As eCostUpdateMethod
		' Compared with Indent later to decide whether linked sales orders are despatched.
		Dim eOrderType As ePurchaseOrderType = Nothing

		Try

            ' The order type enum comes from NumField1 of the PURCHASE_ORDER_TYPE parameter for
            ' this OrderTypeID.
            eOrderType = CInt(clsParamVar.GetClass(typConnection, "PURCHASE_ORDER_TYPE", typPurchaseOrder.OrderTypeID).NumField1)

			'TTP#9903 - This is to show supplier product cost on purchase order 2 as there are different report templates been used for different customers.
			If _typPODefaults Is Nothing Then _typPODefaults = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
			' Val turns the stored default into a number so it can be compared with the numeric
			' Yes value.
			If Val(_typPODefaults.GetValue("SHOW_SUPPLIER_PRODUCT_PURCHASE_COSTS", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
				_bShowSupplierProductCosts = True
			End If

			' All saves below share this transaction. The end of the method commits if every step
			' succeeded and rolls back otherwise.
			typConnection.dbcConnector.BeginTransaction()

			' Addresses of an already receipted order are not re-saved; the header update below
			' still runs because of the bEditingReceipted test.
			If Not bEditingReceipted Then
				' SaveAddress returns the saved address ID, and -1 means failure, which is why the
				' test below is > -1.
				typPurchaseOrder.SupplierAddressID = clsAddress.SaveAddress(typPurchaseOrder.SupplierAddress, typConnection)
				If typPurchaseOrder.SupplierAddressID > -1 Then bSuccess = True
				If bSuccess Then
					typPurchaseOrder.ReceiverAddressID = clsAddress.SaveAddress(typPurchaseOrder.ReceiverAddress, typConnection)
					If typPurchaseOrder.ReceiverAddressID > -1 Then bSuccess = True
				End If
			End If
			'18/10/2013 - TF2897
			'20/10/2016 - TTP1038 - Don't update cost if it's a consignment type order
			If (bEditingReceipted Or typPurchaseOrder._IsReceipt) And Not typPurchaseOrder._IsSundry And Not clsParamVar.GetEnum(typConnection, "PURCHASE_ORDER_TYPE", typPurchaseOrder.OrderTypeID) = ePurchaseOrderType.Consignment Then
				' Cost settings load only for receipts or receipted edits that are neither sundry
				' nor consignment. Otherwise bUpdateCost and bIncludeFreightInProductCost stay
				' False and no cost update runs.
				If _typINVDefaults Is Nothing Then _typINVDefaults = New clsDefaultValueVar(typConnection, "INVENTORY_PRICING")
				' The stored method value is mapped to the enum; only Average and LastCost lead to
				' a cost update.
				eCostUpdateMethod = clsCostUpdateMethodVar.GetEnumValue(Val(_typINVDefaults.GetValue("BUY_COST_UPDATE_METHOD", clsDefaultValueVar.EnumReturnValue.DefaultValue)), typConnection)
				'07/11/2012 - TF4518 - Implement LastCost option
				If eCostUpdateMethod = eCostUpdateMethod.Average OrElse eCostUpdateMethod = eCostUpdateMethod.LastCost Then bUpdateCost = True
				' Overseas orders read OVERSEAS_INC_FREIGHT and local ones LOCAL_INC_FREIGHT. The
				' result decides whether line saves and cost updates add freight to product cost.
				If typPurchaseOrder.OverseasOrder Then
					If CLng(Val(_typINVDefaults.GetValue("OVERSEAS_INC_FREIGHT", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then bIncludeFreightInProductCost = True
				Else
					If CLng(Val(_typINVDefaults.GetValue("LOCAL_INC_FREIGHT", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then bIncludeFreightInProductCost = True
				End If
			End If

			' The header update runs when the addresses saved or when editing a receipted order,
			' the case where the address saves were skipped.
			If bSuccess Or bEditingReceipted Then
				sSQL = GetSQL_Update_PurchaseOrder(typPurchaseOrder, typConnection)
				' Its result replaces bSuccess, so every later step depends on the header write.
				bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

			End If

			If bSuccess Then
				' bEditingReceipted and the freight flag are passed on so lines are saved the same
				' way the costs are worked out.
				bSuccess = clsPurchaseOrderLine.SavePurchaseOrderLines(typPurchaseOrder, bEditingReceipted, bIncludeFreightInProductCost, typConnection)
			End If

			If bSuccess Then
				bSuccess = clsPurchaseOrderAnswer.SavePurchaseOrderAnswers(typPurchaseOrder, typConnection)
			End If

			'09/08/2011 - TF3760
			If bSuccess And bUpdateCost And eCostUpdateMethod = eCostUpdateMethod.Average Then
                ' Average and LastCost are exclusive branches, so at most one cost update runs per
                ' save.
                bSuccess = clsPurchaseOrderLine.UpdateAverageCost(typPurchaseOrder, False, bIncludeFreightInProductCost, typConnection)
				'07/11/2012 - TF4518 - Implement LastCost option
			ElseIf bSuccess And bUpdateCost And eCostUpdateMethod = eCostUpdateMethod.LastCost Then
                bSuccess = clsPurchaseOrderLine.UpdateLastCost(typPurchaseOrder, False, bIncludeFreightInProductCost, typConnection)
			End If

			If bSuccess Then
				bSuccess = clsPurchaseOrderExtraCharges.SavePurchaseOrderExtraCharges(typPurchaseOrder, typConnection)
			End If

			If bSuccess AndAlso typPurchaseOrder._IsReceipt Then		   '   ***TF1861   9/12/11***  If Receipt and status changes then update SupplierproductDocks etc
				' Supplier product records are updated only for receipts.
				bSuccess = UpdateSupplierProduct(typPurchaseOrder, typConnection)
			End If

			If bSuccess Then
				' Pallet tracking rows are saved against the order ID as a purchase-order
				' reference.
				bSuccess = clsPalletTracking.SaveDocumentPalletTrackingRecords(ePalletTrackingReferenceType.PurchaseOrder, typPurchaseOrder.ID, typPurchaseOrder.PalletTrackingLines, typConnection)
			End If

			If bSuccess And typPurchaseOrder._CreateBackOrder Then
				' CreateBackOrder inserts with bFromBackOrder True, so the back order is written
				' inside this same transaction.
				bSuccess = CreateBackOrder(typPurchaseOrder, typConnection)
			End If

            'TTP#8034 - Import Indent Orders to ICS 
            If eOrderType = ePurchaseOrderType.Indent And typPurchaseOrder._IsReceipt And bSuccess Then
                Dim bSODespatched As Boolean
                ' Only receipts of Indent-type orders despatch linked sales orders. A failure here
                ' rolls back the whole update.
                bSuccess = clsSalesOrderAutoDespatch.DespatchSalesOrder_FromPurchaseOrder(typPurchaseOrder, True, typConnection, bSODespatched)
            End If

            '28/08/22 - TTP#9766 - Update Creditor Invoice
            If (typPurchaseOrder.InvoiceID > 0 And typPurchaseOrder._UpdateExchangeRate) AndAlso (typPurchaseOrder.CurrencyID > 0 And typPurchaseOrder.CurrencyID <> clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID) Then
                ' Runs only for an order linked to an invoice, with the exchange rate flagged, in
                ' a currency that is set and is not the company's operating currency.
                bSuccess = UpdateCreditorInvoice_FromPurchaseOrder(typPurchaseOrder, typConnection)
            End If

            '09/05/23 - TTP#10666 - Store stock value in GL
            If typPurchaseOrder._IsReceipt Then
                If bSuccess Then
                    ' Stock value flags are set only when the STORE_STOCK_VALUE_IN_GL client
                    ' preference is Yes.
                    If clsClientPreferences.GetClientPrefDefaultID("STORE_STOCK_VALUE_IN_GL", typConnection) = clsYesNoVar.Yes(typConnection) Then

                        Dim lIDs As New List(Of Long)
                        ' These three IDs are passed as they are, with the order ID, to the SQL
                        ' builder that flags stock distribution records as needing distribution.
                        lIDs.Add(4)
                        lIDs.Add(3)
                        lIDs.Add(10)
                        sSQL = clsStockDistribution.GetSQL_UpdateNeedsDistributionFlag(lIDs, typPurchaseOrder.ID, YesNoType.Yes, typConnection)
                        bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                    End If
                End If
            End If

            'End of transaction
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction
            ' Any failed step, including a failed commit, rolls back everything written since
            ' BeginTransaction.
            If Not bSuccess Then
				typConnection.dbcConnector.RollbackTransaction()
				If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
					' The stored error is cleared after logging so a later call does not report it
					' again.
					typConnection.dbcConnector.ClearErrorException()
				End If
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
		End Try

		' True only when every step and the commit succeeded.
		Return bSuccess

	End Function

    ''' <summary>
    ''' Inserts the purchase order passed in.
    ''' </summary>
    ''' <param name="typPurchaseOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertPurchaseOrder(typPurchaseOrder As cls_PurchaseOrder, bFromBackOrder As Boolean, typConnection As clsConnectionVars, Optional bInTransaction As Boolean = False) As String

        ' Accumulates with &= below, so it must start empty before the insert SQL is added.
        Dim sSQL As String = ""
        Dim bSuccess As Boolean = False
        Dim sNewOrderNumber As String = ""
        Dim dsDataSet As DataSet
        Dim bUpdateCost As Boolean
        Dim bIncludeFreightInProductCost As Boolean
        Dim eCostUpdateMethod As eCostUpdateMethod

        Try

            sSQL = ""

            'TTP#9903 - This is to show supplier product cost on purchase order 2 as there are different report templates been used for different customers.
            If _typPODefaults Is Nothing Then _typPODefaults = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
            If Val(_typPODefaults.GetValue("SHOW_SUPPLIER_PRODUCT_PURCHASE_COSTS", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                _bShowSupplierProductCosts = True
            End If

            ' Only a top-level insert opens its own transaction and starts BackOrderNo at "00".
            ' Back-order inserts and callers passing bInTransaction keep the caller's transaction
            ' and the BackOrderNo already set.
            If Not bFromBackOrder And Not bInTransaction Then
                typPurchaseOrder.BackOrderNo = "00"
                typConnection.dbcConnector.BeginTransaction()
            End If
            '18/10/2013 - TF2897
            '20/10/2016 - TTP1038 - Don't update cost if it's a consignment type order
            If typPurchaseOrder._IsReceipt And Not bFromBackOrder And Not typPurchaseOrder._IsSundry And Not clsParamVar.GetEnum(typConnection, "PURCHASE_ORDER_TYPE", typPurchaseOrder.OrderTypeID, ManageParameters.ReturnTypes.NumField1) = ePurchaseOrderType.Consignment Then
                ' Back-order inserts skip the cost settings too, so the stock cost is updated
                ' once, by the original receipt.
                If _typINVDefaults Is Nothing Then _typINVDefaults = New clsDefaultValueVar(typConnection, "INVENTORY_PRICING")
                eCostUpdateMethod = clsCostUpdateMethodVar.GetEnumValue(Val(_typINVDefaults.GetValue("BUY_COST_UPDATE_METHOD", clsDefaultValueVar.EnumReturnValue.DefaultValue)), typConnection)
                '07/11/2012 - TF4518 - Implement LastCost option
                If eCostUpdateMethod = eCostUpdateMethod.Average OrElse eCostUpdateMethod = eCostUpdateMethod.LastCost Then bUpdateCost = True
                If typPurchaseOrder.OverseasOrder Then
                    If CLng(Val(_typINVDefaults.GetValue("OVERSEAS_INC_FREIGHT", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then bIncludeFreightInProductCost = True
                Else
                    If CLng(Val(_typINVDefaults.GetValue("LOCAL_INC_FREIGHT", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then bIncludeFreightInProductCost = True
                End If
            End If

            ' Unlike UpdatePurchaseOrder, an insert always saves both addresses first, and -1 from
            ' either stops the chain.
            typPurchaseOrder.SupplierAddressID = clsAddress.SaveAddress(typPurchaseOrder.SupplierAddress, typConnection)
            If typPurchaseOrder.SupplierAddressID > -1 Then bSuccess = True
            If bSuccess Then
                typPurchaseOrder.ReceiverAddressID = clsAddress.SaveAddress(typPurchaseOrder.ReceiverAddress, typConnection)
                If typPurchaseOrder.ReceiverAddressID > -1 Then bSuccess = True
            End If

            If bSuccess Then
                sSQL &= GetSQL_Insert_PurchaseOrder(typPurchaseOrder, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' Identity is read right after the insert so the lines, answers, pallet tracking
                ' and order number update use the new ID.
                typPurchaseOrder.ID = typConnection.dbcConnector.Identity
            End If

            If bSuccess Then
                bSuccess = clsPurchaseOrderLine.SavePurchaseOrderLines(typPurchaseOrder, False, bIncludeFreightInProductCost, typConnection)
            End If

            If bSuccess Then
                bSuccess = clsPurchaseOrderAnswer.SavePurchaseOrderAnswers(typPurchaseOrder, typConnection)
            End If

            'TF3375 - Keep cost up to date
            '09/08/2011 - TF3760
            If bSuccess And bUpdateCost And eCostUpdateMethod = eCostUpdateMethod.Average Then
                bSuccess = clsPurchaseOrderLine.UpdateAverageCost(typPurchaseOrder, False, bIncludeFreightInProductCost, typConnection)
                '07/11/2012 - TF4518 - Implement LastCost option
            ElseIf bSuccess And bUpdateCost And eCostUpdateMethod = eCostUpdateMethod.LastCost Then
                bSuccess = clsPurchaseOrderLine.UpdateLastCost(typPurchaseOrder, False, bIncludeFreightInProductCost, typConnection)
            End If

            '18/10/2013 - I've changed the order the following three bits of code appear to avoid the situation where we trying to despatch a purchase type
            'sales order which has already been despatched by the despatch thread in WSDespatch.
            If bSuccess Then
                bSuccess = clsPurchaseOrderExtraCharges.SavePurchaseOrderExtraCharges(typPurchaseOrder, typConnection)
            End If

            If bSuccess AndAlso typPurchaseOrder._IsReceipt Then		  '   ***TF1861   9/12/11***  If Receipt and status changes then update SupplierproductDocks etc
                bSuccess = UpdateSupplierProduct(typPurchaseOrder, typConnection)
            End If

            If bSuccess Then
                bSuccess = clsPalletTracking.SaveDocumentPalletTrackingRecords(ePalletTrackingReferenceType.PurchaseOrder, typPurchaseOrder.ID, typPurchaseOrder.PalletTrackingLines, typConnection)
            End If

            'Get the order number once everything is in.
            If bSuccess Then

                ' The order number is set last, after all child rows are saved, through a T-SQL
                ' variable in one batch.
                sSQL = "DECLARE @OrderNo as nvarchar(20)" & vbCrLf

                If bFromBackOrder Then
                    ' A back order keeps its parent's OrderNo, quoted by Str2SQL, instead of
                    ' getting a new number.
                    sSQL &= "SET @OrderNo = " & typConnection.dbcConnector.Str2SQL(typPurchaseOrder.OrderNo) & vbCrLf

                ElseIf typPurchaseOrder._IsReceipt And Val(_typPODefaults.GetValue("PO_DIRECTPREFIX", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.Yes(typConnection) Then
                    ' Receipts use the PURCHASE_ORDER_DIRECT sequence when the PO_DIRECTPREFIX
                    ' default is Yes; other new orders use PURCHASE_ORDER. GenerateNumber returns
                    ' SQL that is wrapped in parentheses here.
                    sSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber("PURCHASE_ORDER_DIRECT", typConnection) & ")" & vbCrLf

                Else
                    sSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber("PURCHASE_ORDER", typConnection) & ")" & vbCrLf

                End If

                sSQL &= " UPDATE PurchaseOrder "
                sSQL &= "   SET OrderNo = @OrderNo "
                ' vbCrLf ends each statement so the DECLARE, SET and UPDATE run as one batch.
                sSQL &= " WHERE ID = " & typPurchaseOrder.ID & vbCrLf

                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                'If it's from a back order, then we don't want the generated number.
                If bSuccess AndAlso Not bFromBackOrder Then

                    ' The generated number is read back so the return value and any back order
                    ' built from this object carry it.
                    sSQL = "SELECT OrderNo FROM PurchaseOrder WHERE ID = " & typPurchaseOrder.ID
                    dsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                    If typConnection.dbcConnector.DatasetIsEmpty(dsDataSet) = TrueFalseErrorType.False Then
                        typPurchaseOrder.OrderNo = dsDataSet.Tables(0).Rows(0)("OrderNo").ToString
                    End If

                End If

            End If

            If bSuccess Then
                If typPurchaseOrder._CreateBackOrder Then
                    ' CreateBackOrder calls this method again with bFromBackOrder True, so the
                    ' nested insert neither opens nor commits a transaction.
                    bSuccess = CreateBackOrder(typPurchaseOrder, typConnection)
                End If
            End If


            If Not bFromBackOrder And Not bInTransaction Then
                ' Commits only when this call opened the transaction.
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction
                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                End If
            Else
                If Not bSuccess Then
                    ' Nested or caller-managed calls only log the failure; the caller that opened
                    ' the transaction must roll back.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                End If
            End If
            If bSuccess Then
                ' For OrderNo "1234" and BackOrderNo "00" the result is "1234-00".
                sNewOrderNumber = typPurchaseOrder.OrderNo & "-" & typPurchaseOrder.BackOrderNo
            Else
                ' An empty string signals failure, and CreateBackOrder tests for exactly that.
                sNewOrderNumber = ""
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sNewOrderNumber

    End Function

    ''' <summary>
    ''' Creates a back order.
    ''' </summary>
    ''' <param name="typPurchaseOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function CreateBackOrder(typPurchaseOrder As cls_PurchaseOrder, typConnection As clsConnectionVars) As Boolean

        ' Stays False if an exception occurs before the insert result is known.
        Dim bReturn As Boolean
        Dim lOldOrderID As Long

        Try

            'Need to store the original ID.
            lOldOrderID = typPurchaseOrder.ID

            ' PopulateBackOrder works on the same object the caller passed in, so the caller's
            ' order also holds the back-order fields afterwards.
            PopulateBackOrder(typPurchaseOrder, typConnection)

            'Insert the back order.
            typPurchaseOrder.ID = 0
            ' ID 0 and a blank docket number make the insert write a new row instead of reusing
            ' the original's values.
            typPurchaseOrder.DeliveryDocketNo = ""

            ' Passing bFromBackOrder True keeps the parent's OrderNo and the caller's open
            ' transaction.
            bReturn = ("" <> InsertPurchaseOrder(typPurchaseOrder, True, typConnection))

            'Get the original ID back.
            typPurchaseOrder.ID = lOldOrderID

        Catch ex As Exception
            ' The error is logged and False is returned, which lets the caller's success chain
            ' roll back.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return bReturn

    End Function

End Class
