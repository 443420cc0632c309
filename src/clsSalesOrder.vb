' Shared routines that load, check and save sales orders, and that turn an accepted quote into a
' new order. Reads build a WHERE clause, pass it to GetSQL_SalesOrder, and map the resulting
' dataset into cls_SalesOrder objects. UpdateSalesOrder is the central save: one Boolean result is
' threaded through a fixed chain of steps, and each step runs only while that result is still
' True. The chain runs inside a transaction that the method opens and commits itself unless the
' caller already holds one, as UpdateSalesOrders does for a batch. Errors are reported through
' chlHandler.Err_Handler and turned into a False or default return rather than rethrown.
Option Explicit On

Imports DBConnector
Imports ICS_Security
Imports DevExpress.XtraEditors
Imports ICS_Enums
Imports System.Text
Imports ManageParameters.ParameterIDs
Imports DBStructure.clsParameters
Imports DBStructure.clsDespatch

Partial Public Class clsSalesOrder

    Implements AdvancedTextBox.iGetDetails
    ''' <summary>
    ''' Shared by every call and instance; AcceptQuote and UpdateSalesOrder create it on first need
    ''' and then reuse it, so it stays bound to the connection that first created it.
    ''' </summary>
    Private Shared _typDefault As clsDefaultValueVar
    Private Shared _lLockTypeID As Long
    ''' <summary>
    ''' Set only by the constructor; the shared methods here ignore it and use the connection passed
    ''' to each of them.
    ''' </summary>
    Private _typConnection As clsConnectionVars
    Private Shared _hstTaxRates As New Hashtable
    Public Event OrderUpdated As OrderUpdatedEventHandler
    Public Event InvoicePrintProcessed As InvoicePrintProcessedEventHandler
    Public Event PrintingStarted As PrintingStartedEventHandler

    Public Sub New(typConnection As clsConnectionVars)

        MyBase.New()

        _typConnection = typConnection

    End Sub

    ''' <summary>
    ''' Returns False if the user lacks the prospect-convert permission, answers No, or the prospect
    ''' conversion fails; otherwise it returns AcceptQuote's result.
    ''' </summary>
    Public Shared Function ConvertAndAccept(typSalesOrder As cls_SalesOrder, frmToClose As Form, allowNegative As Boolean, typConnection As clsConnectionVars) As Boolean

        Try
            Dim bAllowProspectConvert As Boolean = True

            ' The permission is checked before the user is asked, so a user without it gets only
            ' the warning message and no question.
            If typConnection.chlHandler.SecurityObject.Permission("mnuprospect_convert") Then
                If typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_49", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    Return False
                Else
                    ' Conversion runs only when no customer is linked yet; an order that already
                    ' has a customer goes straight to acceptance.
                    If typSalesOrder.CustomerID = 0 Then
                        ' On success the prospect link is cleared so the order refers only to the
                        ' customer.
                        If clsProspect.ConvertProspectToDebtor(typSalesOrder.ProspectID, typSalesOrder.CustomerID, False, typConnection) Then
                            typSalesOrder.ProspectID = 0
                            typSalesOrder.Prospect = Nothing
                        Else
                            bAllowProspectConvert = False
                        End If
                    End If
                End If
            Else
                typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_13", MsgBoxStyle.Exclamation)
                bAllowProspectConvert = False
            End If

            ' When this is False the function ends without a Return and yields the default False.
            If bAllowProspectConvert Then
                Return AcceptQuote(False, False, frmToClose, typSalesOrder, allowNegative, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a confirmed sales order from the quote, inserts it, then marks the quote's financial
    ''' status. It returns True when the user chooses to open the new order; otherwise it returns
    ''' the result of the status update.
    ''' </summary>
    Public Shared Function AcceptQuote(ByVal bDespatch As Boolean, ByVal bCreateInvoice As Boolean, ByVal frmToClose As Form, ByVal typSalesOrder As cls_SalesOrder, ByVal allowNegative As Boolean, typConnection As clsConnectionVars) As Boolean

        Try

            ' 14 : Happy sofar
            Dim lSOStatusID As Long = CLng(typConnection.prmParameters.GetParamID("SALES_ORDER_FINANCIAL_STATUS", 5, "7", ManageParameters.SearchParam_SortByTypes.ID))

            ' 29 : Set the physical status of the sales quote's corresponding sales order to 'CONFIRMED'
            Dim typQuoteSalesOrder As cls_SalesOrder = clsSalesOrder_Quote.GetSalesOrderFromSalesQuote(typSalesOrder, clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Confirmed, typConnection), typConnection)

            ' 16 : Need to create a new sales order out of the sales quote. 
            Dim sOrderNo As String = InsertSalesOrder(typQuoteSalesOrder, bDespatch, bCreateInvoice, allowNegative, False, typConnection, False, 0)

            ' InsertSalesOrder returns the new order number, and an empty string signals that the
            ' insert failed.
            AcceptQuote = (sOrderNo <> "")

            ' The quote's own status is changed only after the new order exists, so a failed
            ' insert leaves the quote untouched.
            If AcceptQuote Then
                ' 27 : Change the financial status of the sales quote
                AcceptQuote = clsSalesOrder_Quote.UpdateFinancialStatusID(lSOStatusID, typSalesOrder.ID, False, typQuoteSalesOrder.ID, typConnection)

                ' 30 : Open the new sales order
                typSalesOrder.OrderNo = sOrderNo
            End If

            If AcceptQuote Then

                If _typDefault Is Nothing Then _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")

                ' Val turns both sides into numbers before comparing, and any text that is not
                ' numeric becomes 0.
                If Val(_typDefault.GetValue("DESPATCH_AFTER_ACCEPT_QUOTE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                    ' If the user answers No, no further message is shown and the status-update
                    ' result is returned.
                    If typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_52", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        ShowSalesOrderForm(CInt(typQuoteSalesOrder.ID), frmToClose, typConnection)
                        Return True
                    End If
                Else
                    typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_84", MsgBoxStyle.Information, New String() {typQuoteSalesOrder.OrderNo})
                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' GetMenuForm can return Nothing, and in that case the method exits without opening anything
    ''' or closing frmToClose.
    ''' </summary>
    Private Shared Sub ShowSalesOrderForm(iID As Integer, frmToClose As Form, typConnection As clsConnectionVars)

        Try
            ' Held as Object, so SalesOrderID and Show are bound at run time and the form type is
            ' never referenced here.
            Dim frmSalesOrder As Object = typConnection.chlHandler.ApplicationObject.GetMenuForm("mnuSalesOrder_invoice", False)

            If frmSalesOrder Is Nothing Then Exit Sub

            ' The ID is set before Show so that the form loads this order when it opens.
            frmSalesOrder.SalesOrderID = iID
            frmSalesOrder.Show()
            If frmToClose IsNot Nothing Then frmToClose.Close()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Selects orders in the physical status whose Numfield1 is 9, for one customer, warehouse and
    ''' destination. For CustomerID 12, Warehouseid 3, ReceiverID 40 and CurrentOrderID 7, the
    ''' clause ends "AND CustomerID = 12 AND WarehouseID = 3 AND DestinationID = 40 AND ID &lt;&gt;
    ''' 7". On an exception the empty list is returned.
    ''' </summary>
    Public Shared Function GetForecastSalesOrders(ByVal sSearchClause As String, typConnection As clsConnectionVars, CustomerID As Long, Warehouseid As Long, ReceiverID As Long, Optional CurrentOrderID As Long = 0) As List(Of cls_SalesOrder)

        Dim lstSOs As New List(Of cls_SalesOrder)
        Try

            Dim sCriteria As New StringBuilder
            sCriteria.AppendLine(" WHERE OperationalStatusID = (SELECT ID FROM PARAM WHERE PARAM = 'SALES_ORDER_PHYSICAL_STATUS' AND Numfield1 = 9)")
            sCriteria.AppendLine(" AND CustomerID = " & CustomerID)
            sCriteria.AppendLine(" AND WarehouseID = " & Warehouseid)
            sCriteria.AppendLine(" AND DestinationID = " & ReceiverID)
            ' The default of 0 skips the exclusion, so every matching order is returned.
            If CurrentOrderID > 0 Then
                sCriteria.AppendLine(" AND ID <> " & CurrentOrderID)
            End If
            ' Appended after the WHERE clause as it stands, so a non-empty clause must begin with
            ' a conjunction such as AND.
            If sSearchClause <> "" Then sCriteria.AppendLine(sSearchClause)

            lstSOs = GetSalesOrders(sCriteria.ToString, typConnection, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstSOs

    End Function

    ''' <summary>
    ''' On an exception the empty list created at the start is returned.
    ''' </summary>
    Public Shared Function GetSalesOrders(ByVal sSearchClause As String, typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As List(Of cls_SalesOrder)

        Dim lstOrders As New List(Of cls_SalesOrder)

        Try

            Dim sSQL As String = GetSQL_SalesOrder(typConnection, sSearchClause)

            lstOrders = Populate_SalesOrders(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstOrders

    End Function

    ''' <summary>
    ''' Builds " WHERE [ID] = n" and hands it to the string overload; for ID 42 the clause is "
    ''' WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetSalesOrder(ByVal lSalesOrderID As Long, typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_SalesOrder

        Dim typOrder As New cls_SalesOrder

        Try

            typOrder = GetSalesOrder(" WHERE [ID] = " & lSalesOrderID, typConnection, bHeaderOnly)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typOrder

    End Function

    ''' <summary>
    ''' Unless bHeaderOnly is set, the destination address, customer, warehouse and fleet are each
    ''' loaded by a separate lookup after the header. On an exception the caller gets whatever
    ''' object was assigned before the failure.
    ''' </summary>
    Public Shared Function GetSalesOrder(ByVal sSearchClause As String, typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_SalesOrder

        Dim typOrder As New cls_SalesOrder

        Try

            Dim sSQL As String = GetSQL_SalesOrder(typConnection, sSearchClause)

            typOrder = Populate_SalesOrder(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

            If bHeaderOnly = False Then

                clsAddress.GetAddress(typConnection, typOrder.DestinationAddressID, typOrder.DestinationAddress)
                PopulateCustomer(typOrder, typConnection)
                PopulateWarehouse(typOrder, typConnection)
                PopulateFleet(typOrder, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typOrder

    End Function

    ''' <summary>
    ''' Returns the default Date value when the order is not found or the query fails, so callers
    ''' cannot tell those cases apart from the result alone.
    ''' </summary>
    Public Shared Function GetSalesOrderLastUpdated(lOrderID As Long, typConnection As clsConnectionVars) As Date

        Dim dtLastUpdated As Date

        Try

            Dim sSQL As String = "SELECT LastUpdated FROM SalesOrder WHERE ID = " & lOrderID
            Dim ds As Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty has three outcomes: Error when the query failed, True when it
            ' returned no rows, and False when it returned rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    dtLastUpdated = CDate(ds.Tables(0).Rows(0).Item("LastUpdated"))
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtLastUpdated

    End Function

    ''' <summary>
    ''' Returns True only when another order of the same customer carries the same reference and is
    ''' not in the Forecast physical status. It returns False on error, on no match, or on an
    ''' exception.
    ''' </summary>
    Public Shared Function IsExist_CustomerReference(sCode As String, typConnection As clsConnectionVars, Optional ByVal lDebtorID As Long = 0, Optional ByVal lExceptID As Long = 0, Optional sExceptOrderNo As String = "") As Boolean

        Dim bRes As Boolean = False

        Try

            Dim sSQL As String = ""
            Dim DSet As Data.DataSet

            'Finds all the orders of the customer with the same reference
            sSQL = " SELECT * FROM [SalesOrder] WHERE [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [CustomerID] = " & lDebtorID
            ' The default lExceptID of 0 excludes only a row whose ID is 0.
            sSQL = sSQL & " AND [ID] <> " & lExceptID

            ' An order number is excluded only when one is given, so an order can be recognised by
            ' number before it has an ID.
            If sExceptOrderNo <> "" Then
                sSQL = sSQL & " AND [OrderNo] <> " & typConnection.dbcConnector.Str2SQL(sExceptOrderNo)
            End If

            ' The Forecast status ID is looked up through its NumField1 value, so forecast orders
            ' never count as duplicates.
            sSQL = sSQL & " AND OperationalStatusID <> " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Forecast, ManageParameters.ReturnTypes.NumField1, False)
            DSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(DSet)

                Case TrueFalseErrorType.Error
                    'An error occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRes

    End Function

    ''' <summary>
    ''' Saves every order in one transaction: orders with an ID of 0 or less are inserted and the
    ''' rest are updated. The first failure stops the loop and rolls the whole batch back. An empty
    ''' list still commits an empty transaction and returns the commit result.
    ''' </summary>
    Public Shared Function UpdateSalesOrders(typConnection As clsConnectionVars, lstSalesOrders As List(Of cls_SalesOrder)) As Boolean

        UpdateSalesOrders = False

        Try

            typConnection.dbcConnector.BeginTransaction()

            UpdateSalesOrders = True

            For Each typSalesOrder In lstSalesOrders

                If typSalesOrder.ID <= 0 Then
                    UpdateSalesOrders = (InsertSalesOrder(typSalesOrder, False, False, False, False, typConnection, True, 0) <> "")
                Else
                    ' bWithinTxn is passed as True so that UpdateSalesOrder neither commits nor
                    ' rolls back, leaving both to this method.
                    UpdateSalesOrders = UpdateSalesOrder(typSalesOrder, False, False, False, False, typConnection, False, True, Nothing, Nothing, False, 0)
                End If

                If Not UpdateSalesOrders Then Exit For

            Next

            ' A failed commit also leads to the rollback on the next line.
            If UpdateSalesOrders Then UpdateSalesOrders = typConnection.dbcConnector.CommitTransaction()
            If UpdateSalesOrders = False Then typConnection.dbcConnector.RollbackTransaction()

        Catch ex As Exception
            ' An exception also rolls the whole batch back.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Each step below runs only while the running result is True, and the steps run in order:
    ''' address, fleet, header, line cost, lines, extra charges, despatch, chassis, packages, back
    ''' order, invoice, consignment, make-to-order, deposit, pallets, replenishment, reorder status.
    ''' With bWithinTxn False it owns the transaction; otherwise the caller commits or rolls back.
    ''' </summary>
    Public Shared Function UpdateSalesOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal bDespatch As Boolean, ByVal bFinancialOnly As Boolean, ByVal bCreateInvoice As Boolean, ByVal bAllowNegative As Boolean, typConnection As clsConnectionVars, Optional ByVal bDeleteLines As Boolean = False, Optional bWithinTxn As Boolean = False, Optional prgProgressBar As ProgressBar = Nothing, Optional lblProgress As Label = Nothing, Optional bDeleteCNLines As Boolean = False, Optional lPreferManifestID As Long = 0) As Boolean

        UpdateSalesOrder = False

        Try

            ' Created here because the UPDATE_CONSIGNMENT check further down reads _typDefault
            ' without testing for Nothing.
            If _typDefault Is Nothing Then _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")

            If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()

            ' Saving the address is the only step that can first set the result to True; a
            ' financial-only save skips it and relies on bFinancialOnly to go on.
            If bFinancialOnly = False Then

                ' A returned ID of -1 or lower means the address save failed.
                typSalesOrder.DestinationAddressID = clsAddress.SaveAddress(typSalesOrder.DestinationAddress, typConnection)
                If typSalesOrder.DestinationAddressID > -1 Then UpdateSalesOrder = True
            End If

            If (UpdateSalesOrder Or bFinancialOnly) AndAlso typSalesOrder._HasFleetDetails Then
                ' A NumField1 of 0 means no fleet is linked yet, so a new fleet is inserted and
                ' its ID is written back into NumField1.
                If typSalesOrder.NumField1 = 0 Then
                    UpdateSalesOrder = clsFleet.InsertFleet(typSalesOrder.Fleet, typConnection, True)
                    typSalesOrder.NumField1 = typSalesOrder.Fleet.ID
                Else
                    If typSalesOrder.Fleet.OdometerIndicated > 0 Then
                        Dim typOdoReading As cls_TMS_OdometerReading = clsFleet.PopulateOdometerReading(typSalesOrder.Fleet, typConnection)
                        typOdoReading.FleetID = typSalesOrder.Fleet.ID
                        Dim sSQL As String = clsOdometerReading.GetSQL_Insert_TMS_OdometerReading(typOdoReading, typConnection)
                        UpdateSalesOrder = typConnection.dbcConnector.ExecTransaction(sSQL)
                        ' The fleet odometer is updated only after the reading row has been
                        ' inserted.
                        If UpdateSalesOrder Then
                            sSQL = clsFleet.GetSQL_UpdateFleetOdo(typOdoReading, typConnection)
                            UpdateSalesOrder = typConnection.dbcConnector.ExecTransaction(sSQL)
                        End If
                    End If
                End If
            End If

            ' Totals are recalculated before the header SQL is built so that the stored totals
            ' match the current lines.
            CalculateTotals(typSalesOrder, typConnection)

            ' With bFinancialOnly set, the header update runs whatever the earlier steps returned,
            ' and its result becomes the running result.
            If UpdateSalesOrder Or bFinancialOnly Then

                Dim sGenerateSQL As String = GetSQL_Update_SalesOrder(typSalesOrder, typConnection, bDespatch)
                UpdateSalesOrder = typConnection.dbcConnector.ExecTransaction(sGenerateSQL)

            End If

            If UpdateSalesOrder Or bFinancialOnly Then
                ' Every status listed here recalculates the line unit cost with the same
                ' arguments; only a status not listed keeps the stored unit cost.
                Select Case clsSalesOrderPhysicalStatusVariables.GetEnumValue(typSalesOrder.OperationalStatusID, typConnection)
                    Case eSalesOrdPhysicalStatus.InTransit, eSalesOrdPhysicalStatus.Despatched, eSalesOrdPhysicalStatus.Delivered
                        clsSalesOrderLine.CalcLineUnitCost(typSalesOrder, typConnection, 0, False)
                    Case eSalesOrdPhysicalStatus.PickJobGenerated,
                         eSalesOrdPhysicalStatus.PartPicked,
                         eSalesOrdPhysicalStatus.Picked
                        clsSalesOrderLine.CalcLineUnitCost(typSalesOrder, typConnection, 0, False)
                    Case eSalesOrdPhysicalStatus.Entered
                        clsSalesOrderLine.CalcLineUnitCost(typSalesOrder, typConnection, 0, False)
                    Case eSalesOrdPhysicalStatus.Confirmed
                        clsSalesOrderLine.CalcLineUnitCost(typSalesOrder, typConnection, 0, False)
                    Case eSalesOrdPhysicalStatus.Forecast
                        clsSalesOrderLine.CalcLineUnitCost(typSalesOrder, typConnection, 0, False)
                    Case Else
                        'LEAVE UNIT COST
                End Select
            End If

            ' 11 : !!!IMPORTANT!!! When Stock is despatched, a "pick stock" function needs to be called. 
            '      This will create a despatch note from the pickeid items and out stock

            If UpdateSalesOrder Then

                ' Without a progress bar, bDeleteCNLines is passed through; with one, the progress
                ' controls are forwarded and that flag is passed as False.
                If IsNothing(prgProgressBar) Then
                    UpdateSalesOrder = clsSalesOrderLine.SaveSalesOrderLines(typSalesOrder, typConnection, bDespatch, bFinancialOnly, bDeleteLines, Nothing, Nothing, bDeleteCNLines)
                Else
                    UpdateSalesOrder = (clsSalesOrderLine.SaveSalesOrderLines(typSalesOrder, typConnection, bDespatch, bFinancialOnly, bDeleteLines, prgProgressBar, lblProgress, False))
                End If

            End If

            If UpdateSalesOrder Then UpdateSalesOrder = clsSalesOrderExtraCharge.SaveSalesOrderExtraCharges(typSalesOrder, typConnection)

            ' And does not short-circuit, but the despatch step is only assigned and run when both
            ' the running result and bDespatch are True.
            If (UpdateSalesOrder And bDespatch) Then UpdateSalesOrder = DespatchOrder(typSalesOrder, bAllowNegative, typConnection)

            ' Chassis details are updated only when finance details are flagged and a fleet ID is
            ' held in NumField1.
            If (UpdateSalesOrder And typSalesOrder._FinanceDetails And typSalesOrder.NumField1 > 0) Then UpdateSalesOrder = clsMFGChassis.UpdateChassisFromSalesOrder(typSalesOrder, bCreateInvoice, True, typConnection)

            If UpdateSalesOrder Then UpdateSalesOrder = clsSalesOrderPackage.SaveSalesOrderPackages(typSalesOrder, bDespatch, typConnection)

            ' CreateBackOrder returns the new order number, and an empty string counts as failure.
            If (UpdateSalesOrder And typSalesOrder._CreateBackOrder And bDespatch) Then UpdateSalesOrder = (CreateBackOrder(typSalesOrder, typConnection) <> "")

            If (UpdateSalesOrder And bCreateInvoice) Then UpdateSalesOrder = clsPreInvoice_SalesOrder.CreateSalesOrderInvoice(typSalesOrder.ID, typConnection, typSalesOrder, True)

            'Is the sales order a despatched sales order with deliveries detailed?
            'If it is create a consignment
            If UpdateSalesOrder Then
                ' A consignment is created only on despatch, for a delivery-required order that is
                ' not a credit note, and only when the first line has no consignment yet.
                If bDespatch AndAlso typSalesOrder.DeliveryRequired = YesNoType.Yes AndAlso typSalesOrder.SalesOrderLines(0).ConsignmentID = 0 AndAlso typSalesOrder.IsCreditNote <> YesNoType.Yes Then
                    ' 17: Create a new consignment from the sales order object.

                    If _typDefault Is Nothing Then _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")
                    ' Both defaults must differ from Yes; either one set to Yes stops the
                    ' consignment from being created here.
                    If (_typDefault.GetValue_DefaultValue("PREVENT_CONSIGN_ON_DESPATCH") <> clsYesNoVar.Yes(typConnection)) And (_typDefault.GetValue_DefaultValue("SO_CREATE_CONSIGNMENT_BEFORE_DESPATCH") <> clsYesNoVar.Yes(typConnection)) Then
                        UpdateSalesOrder = CreateConsignment(typSalesOrder, True, True, typConnection, lPreferManifestID)
                    End If
                End If
            End If

            ' 18 : Make consignment schedule Live
            If _typDefault.GetValue_DefaultValue("UPDATE_CONSIGNMENT") = clsYesNoVar.Yes(typConnection) Then
                ' The count check guards the index into the first line; the consignment is updated
                ' only when that line already points to one.
                If typSalesOrder.SalesOrderLines.Count > 0 AndAlso typSalesOrder.SalesOrderLines(0).ConsignmentID > 0 Then
                    If UpdateSalesOrder Then UpdateSalesOrder = UpdateConsignment(typSalesOrder, typConnection)
                End If
            End If

            ' 12 : A new order needs to be made up from the component parts of the kit

            If UpdateSalesOrder And bCreateInvoice And typSalesOrder.OrderTypeID > 0 Then UpdateSalesOrder = MakeToOrder(typConnection, typSalesOrder, True, True)

            ' A deposit is saved only when its total amount is above zero.
            If UpdateSalesOrder And typSalesOrder.DepositDetails.TotalAmount > 0 Then UpdateSalesOrder = SaveDeposit(typSalesOrder, typConnection)

            If UpdateSalesOrder Then UpdateSalesOrder = clsPalletTracking.SaveDocumentPalletTrackingRecords(ePalletTrackingReferenceType.SalesOrder, typSalesOrder.ID, typSalesOrder.PalletTrackingLines, typConnection)

            'Creates a corresponding Purchase Order to support stock needed for this sales order When it is entered/confirmed
            If (UpdateSalesOrder AndAlso Not bDespatch) And typSalesOrder.FinancialStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_FINANCIAL_STATUS", eSalesOrdFinancialStatus.Open, ManageParameters.ReturnTypes.NumField1, False) AndAlso typSalesOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Confirmed, ManageParameters.ReturnTypes.NumField1, False) Then
                UpdateSalesOrder = UpdateReplenishPurchaseOrder(typSalesOrder, typConnection)
            End If

            ' Reorder status is updated only on despatch of an order linked to a stock reorder.
            If UpdateSalesOrder And bDespatch And typSalesOrder.StockReOrderID > 0 Then UpdateSalesOrder = UpdateStockReOrderStatus(typSalesOrder, typConnection)

            ' Only the transaction owner commits; a failed commit falls into the rollback below.
            If bWithinTxn = False Then

                If UpdateSalesOrder Then
                    UpdateSalesOrder = typConnection.dbcConnector.CommitTransaction()
                End If

                If UpdateSalesOrder = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' The connector's error is reported when it has one, since a False step may
                    ' not have thrown.
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    End If
                End If

            End If

            ' Runs after the commit or rollback and whatever the result, with the order ID as it
            ' stands.
            SalesOrder_MaxNumberUsed(typSalesOrder.ID, typConnection, False)


        Catch ex As Exception
            ' Only an owned transaction is rolled back; inside a caller's transaction, the False
            ' return makes the caller roll back.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stamps OrderChangedDate with the database server's GetDate() through ExecSQL rather than the
    ''' ExecTransaction used by the save chain. It returns the ExecSQL result, or False after an
    ''' exception.
    ''' </summary>
    Public Shared Function OriginalSalesOrderChanged(ByVal lOrderID As Long, typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSQL As String = "UPDATE SalesOrder SET OrderChangedDate = GetDate()" & " WHERE ID = " & lOrderID
            OriginalSalesOrderChanged = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


End Class
