Imports DBConnector
Imports AdvancedTextBox
Imports CentralHandlerLibrary

Partial Public Class clsSalesOrder
    Implements iGetDetails

#Region "Get / Save Functions"
    ''' <summary>
    ''' Once no other sales order with one of the four listed statuses still points at this stock
    ''' re-order, the re-order is moved to STOCK_REPLENISH_STATUS 3. If others remain, it is left
    ''' unchanged and True is returned.
    ''' </summary>
    Private Shared Function UpdateStockReOrderStatus(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim RecordSet As DataSet
            Dim strSQL As String

            strSQL = "SELECT ID FROM SalesOrder WHERE StockReOrderID = " & typSalesOrder.StockReOrderID & " AND ID <> " & typSalesOrder.ID
            strSQL &= " AND OperationalStatusID IN (" & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 1, ManageParameters.ReturnTypes.NumField1)
            strSQL &= ", " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 2, ManageParameters.ReturnTypes.NumField1)
            strSQL &= ", " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 3, ManageParameters.ReturnTypes.NumField1)
            strSQL &= ", " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 4, ManageParameters.ReturnTypes.NumField1)
            strSQL &= ")" 'Check if there are other sales orders, if not then update the reOrder status
            RecordSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(RecordSet)
                Case TrueFalseErrorType.True
                    strSQL = "UPDATE StockReOrder SET StatusID = " & clsParamVar.GetID(typConnection, "STOCK_REPLENISH_STATUS", 3, ManageParameters.ReturnTypes.NumField1) & " WHERE ID = " & typSalesOrder.StockReOrderID
                    Return typConnection.dbcConnector.ExecTransaction(strSQL)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case Else
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the instructions, notes and carton count onto every purchase order that references
    ''' this sales order.
    ''' </summary>
    Private Shared Function UpdateReplenishPurchaseOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String
            strSQL = "UPDATE PurchaseOrder SET Instructions = " & typConnection.dbcConnector.Str2SQL(typSalesOrder.Instructions)
            strSQL &= ", OrderNotes = " & typConnection.dbcConnector.Str2SQL(typSalesOrder.Notes)
            strSQL &= ", ExpectedCartons = " & typSalesOrder.TotalCartons
            strSQL &= " WHERE SalesOrderID = " & typSalesOrder.ID
            Return typConnection.dbcConnector.ExecTransaction(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice number when bCreateInvoice is set, otherwise the order number, and an
    ''' empty string on failure. Each step after the address save runs only while bOK is still True.
    ''' </summary>
    Public Shared Function InsertSalesOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal bDespatch As Boolean, ByVal bCreateInvoice As Boolean, ByVal bAllowNegative As Boolean, ByVal bFromBackOrder As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal lPreferManifestID As Long = 0) As String
        Try

            InsertSalesOrder = ""
            Dim bOK As Boolean = False
            Dim strSQL As String = ""
            Dim rsData As DataSet
            Dim strInvoiceNo As String = ""

            ' Only back orders keep a back order number other than "00".
            If Not bFromBackOrder Then
                typSalesOrder.BackOrderNo = "00"
            End If

            'If it's not within a transaction then start a tansaction....
            If Not bWithinTxn And Not bFromBackOrder Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            'Save the address
            typSalesOrder.DestinationAddressID = clsAddress.SaveAddress(typSalesOrder.DestinationAddress, typConnection)

            ' An address ID of -1 or below is the failure signal from SaveAddress.
            If typSalesOrder.DestinationAddressID > -1 Then bOK = True

            If bOK AndAlso typSalesOrder._HasFleetDetails Then

                ' NumField1 holds the fleet ID. Zero means no fleet record exists yet; after the
                ' insert it carries the new ID that the chassis update below tests for.
                If typSalesOrder.NumField1 = 0 Then
                    'New Fleet record
                    bOK = clsFleet.InsertFleet(typSalesOrder.Fleet, typConnection, True)
                    typSalesOrder.NumField1 = typSalesOrder.Fleet.ID
                Else
                    If typSalesOrder.Fleet.OdometerIndicated > 0 Then
                        'Check whether odometer is populated - then an update is required -
                        'we already validate the reading during the save so we don't need to 
                        'do that again.
                        Dim typTMSOdo As cls_TMS_OdometerReading = clsFleet.PopulateOdometerReading(typSalesOrder.Fleet, typConnection)
                        ' The reading is linked to the fleet before its insert SQL is built. The
                        ' fleet's own odometer is only updated once the reading row has been
                        ' inserted.
                        typTMSOdo.FleetID = typSalesOrder.Fleet.ID
                        strSQL = clsOdometerReading.GetSQL_Insert_TMS_OdometerReading(typTMSOdo, typConnection)
                        bOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                        If bOK Then
                            strSQL = clsFleet.GetSQL_UpdateFleetOdo(typTMSOdo, typConnection)
                            bOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                        End If
                    End If
                End If
            End If

            Dim strOrderPrefix As String = clsWarehouse.GetOrderNumberPrefix_IfUsed(typSalesOrder.WarehouseID, typConnection)


            If bOK Then
                'Get the Order Number...

                strSQL &= "DECLARE @OrderNo as nvarchar(20)" & vbNewLine

                ' A back order reuses the order number it was given rather than drawing a new one.
                ' Credit notes draw from their own sequence.
                If bFromBackOrder Then
                    strSQL &= "SET @OrderNo = " & typConnection.dbcConnector.Str2SQL(typSalesOrder.OrderNo) & vbNewLine
                ElseIf typSalesOrder.IsCreditNote = YesNoType.Yes Then 'Credit Note
                    strSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "SALES_CREDIT_NOTE", strOrderPrefix, "") & ")" & vbNewLine
                Else
                    strSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "SALES_ORDER", strOrderPrefix, "") & ")" & vbNewLine
                End If

                strSQL &= GetSQL_Insert_SalesOrder(typSalesOrder, typConnection, bDespatch)
                bOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                If bOK Then
                    typSalesOrder.ID = typConnection.dbcConnector.Identity
                Else
                    typSalesOrder.ID = 0
                End If
                ' The number was produced on the server, so it is read back by ID. If the read
                ' returns nothing, OrderNo keeps its previous value.
                If Not bFromBackOrder Then
                    'Get the new order Number
                    strSQL = "SELECT OrderNo FROM SalesOrder WHERE ID = " & typSalesOrder.ID
                    rsData = typConnection.dbcConnector.GetDataSet(strSQL)
                    If typConnection.dbcConnector.DatasetIsEmpty(rsData) = TrueFalseErrorType.False Then
                        typSalesOrder.OrderNo = rsData.Tables(0).Rows(0)("OrderNo").ToString
                    End If
                End If
            End If


            If bOK Then
                ' Line unit costs are calculated only for the listed statuses, and before the
                ' lines are saved so that the save below sees them.
                Select Case clsSalesOrderPhysicalStatusVariables.GetEnumValue(typSalesOrder.OperationalStatusID, typConnection)
                    Case eSalesOrdPhysicalStatus.Confirmed, eSalesOrdPhysicalStatus.OutDespatch, eSalesOrdPhysicalStatus.Despatched, eSalesOrdPhysicalStatus.ShortDespatch, _
                            eSalesOrdPhysicalStatus.Invoiced, eSalesOrdPhysicalStatus.Statemented, eSalesOrdPhysicalStatus.Entered, eSalesOrdPhysicalStatus.OrderSent, eSalesOrdPhysicalStatus.OverDespatch, eSalesOrdPhysicalStatus.Forecast
                        clsSalesOrderLine.CalcLineUnitCost(typSalesOrder, typConnection)
                End Select
            End If

            If bOK Then
                bOK = clsSalesOrderLine.SaveSalesOrderLines(typSalesOrder, typConnection, bDespatch)
            End If

            If bOK Then
                bOK = clsSalesOrderExtraCharge.SaveSalesOrderExtraCharges(typSalesOrder, typConnection)
            End If

            If bOK And bDespatch Then ' Update StockValue
                bOK = DespatchOrder(typSalesOrder, bAllowNegative, typConnection)
            End If


            ' The chassis is updated only for orders with finance details that are linked to a
            ' fleet record.
            If bOK And typSalesOrder._FinanceDetails And typSalesOrder.NumField1 > 0 Then
                bOK = clsMFGChassis.UpdateChassisFromSalesOrder(typSalesOrder, bCreateInvoice, True, typConnection)
            End If

            If bOK Then
                bOK = clsSalesOrderPackage.SaveSalesOrderPackages(typSalesOrder, bDespatch, typConnection)
            End If

            ' The back order is inserted inside this order's open transaction, so a failure there
            ' rolls back the parent order too. An empty back order number is the failure signal.
            If bOK And typSalesOrder._CreateBackOrder Then
                Dim strBackOrderNo As String = CreateBackOrder(typSalesOrder, typConnection)
                bOK = (strBackOrderNo <> "")
            End If

            ' A back order is never invoiced on its own insert.
            If bOK And bCreateInvoice And Not bFromBackOrder Then
                'POPULATE OBJECT
                bOK = clsPreInvoice_SalesOrder.CreateSalesOrderInvoice(typSalesOrder.ID, typConnection, typSalesOrder, True)
                If bOK Then
                    strSQL = "SELECT InvoiceNo FROM FMS_InvoiceHeader WHERE ID = " & typSalesOrder.InvoiceID
                    rsData = typConnection.dbcConnector.GetDataSet(strSQL)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(rsData)
                        Case TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                        Case TrueFalseErrorType.True
                        Case TrueFalseErrorType.False
                            strInvoiceNo = rsData.Tables(0).Rows(0)("InvoiceNo").ToString
                    End Select
                End If
            End If
            ' Defaults are loaded once per process with the first connection seen and are shared
            ' by every later call.
            If _typDefault Is Nothing Then _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")

            ' A consignment is raised on despatch, or before despatch when that default is Yes. It
            ' is never raised for back orders, credit notes, orders with no delivery, or when
            ' PREVENT_CONSIGN_ON_DESPATCH is Yes.
            If bOK And (bDespatch Or _typDefault.GetValue_DefaultValue("SO_CREATE_CONSIGNMENT_BEFORE_DESPATCH") = clsYesNoVar.Yes(typConnection)) Then
                'Create the consignment
                If typSalesOrder.DeliveryRequired = YesNoType.Yes AndAlso Not bFromBackOrder AndAlso _
                  typSalesOrder.IsCreditNote <> YesNoType.Yes AndAlso _typDefault.GetValue_DefaultValue("PREVENT_CONSIGN_ON_DESPATCH") <> clsYesNoVar.Yes(typConnection) Then
                    bOK = CreateConsignment(typSalesOrder, bDespatch, True, typConnection, lPreferManifestID)
                End If
            End If
            If bOK And bCreateInvoice Then
                If typSalesOrder.OrderTypeID > 0 Then
                    bOK = MakeToOrder(typConnection, typSalesOrder, True, True)
                End If
            End If


            ' With a deposit, SaveDeposit reserves a pro forma number itself when needed.
            ' Otherwise a number is reserved here only for uninvoiced orders when
            ' RESERVE_INVOICE_NO_ON_SAVE is Yes, and the outcome of that reservation does not
            ' change bOK.
            If bOK And typSalesOrder.DepositDetails.TotalAmount > 0 Then
                bOK = SaveDeposit(typSalesOrder, typConnection)
            Else
                If bOK Then
                    If Not bCreateInvoice AndAlso _typDefault.GetValue_DefaultValue("RESERVE_INVOICE_NO_ON_SAVE") = clsYesNoVar.Yes(typConnection) Then
                        clsPreInvoice_SalesOrder.ReserveProFormaInvoiceNumber(typSalesOrder, typConnection, True)
                    End If
                End If
            End If

            If bOK Then
                bOK = clsPalletTracking.SaveDocumentPalletTrackingRecords(ePalletTrackingReferenceType.SalesOrder, _
                                                        typSalesOrder.ID, typSalesOrder.PalletTrackingLines, typConnection)
            End If

            'If the transaction has started here and not in a previous call ie according to bFromBackOrder and bWithinTxn then Commit/Rollback this one.
            If Not bFromBackOrder And Not bWithinTxn Then
                ' A failed commit also falls through to the rollback. The connector error is
                ' logged only when it holds one, since helper failures log their own errors.
                If bOK Then
                    bOK = typConnection.dbcConnector.CommitTransaction()
                End If
                If Not bOK Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If Not typConnection.dbcConnector.GetErrorException() Is Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    End If
                End If
            End If

            If bOK Then
                If bCreateInvoice Then
                    InsertSalesOrder = strInvoiceNo
                Else
                    InsertSalesOrder = typSalesOrder.OrderNo
                End If
            Else
                InsertSalesOrder = ""
            End If
            '3.2.3.2
            SalesOrder_MaxNumberUsed(typSalesOrder.ID, typConnection)
        Catch ex As Exception
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Keeps SalesOrder.MaxNumberUsed at least as high as the highest line number and returns the
    ''' larger of the two. For example, lines up to 7 with 5 stored writes 7 and returns 7; with 9
    ''' stored, nothing is written and 9 is returned.
    ''' </summary>
    Public Shared Function SalesOrder_MaxNumberUsed(ByVal lOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Integer
        Dim lMaxLineNumber As Integer = 0
        Try
            Dim strSQL As String = ""
            Dim rsData As DataSet
            Dim iMaxStockLineNum As Integer = 0
            ' Because of the inner join, an order with no lines yields one row of nulls, turned
            ' into 0 and 0. The method then returns 0 without writing, even if MaxNumberUsed is
            ' higher.
            strSQL = "SELECT isnull( MAX(SOL.LineNumber), 0) "
            strSQL &= " , ISNULL(MAX (so.MaxNumberUsed), 0) "
            strSQL &= " FROM SalesOrderLIne SOL "
            strSQL &= " Join SalesOrder SO on SO.ID = SOL.SalesOrderID "
            strSQL &= " WHERE SalesOrderID = " & lOrderID
            rsData = typConnection.dbcConnector.GetDataSet(strSQL)
            If rsData.Tables(0).Rows.Count > 0 Then
                lMaxLineNumber = Val(rsData.Tables(0).Rows(0)(0))
                iMaxStockLineNum = Val(rsData.Tables(0).Rows(0)(1))
            End If
            If iMaxStockLineNum >= lMaxLineNumber Then
                Return iMaxStockLineNum
            End If
            strSQL = "Update SalesOrder set MaxNumberUsed = " & lMaxLineNumber
            strSQL &= " WHERE ID = " & lOrderID
            typConnection.dbcConnector.ExecSQL(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' On an exception, whatever line number was read before the failure is returned.
        Return lMaxLineNumber

    End Function

    ''' <summary>
    ''' Records a deposit against the real invoice when InvoiceID is set. Otherwise it goes against
    ''' a pro forma invoice, reserving one first if the order has none. The receipt and the debtor
    ''' movements are executed as one batch at the end.
    ''' </summary>
    Private Shared Function SaveDeposit(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strInvoiceNo As String = ""
            Dim strSQL As String
            Dim bOK As Boolean
            Dim cNewAmount As Decimal
            Dim dtNewDueDate As Date
            'Add the customer ID to the deposit object
            typSalesOrder.DepositDetails.CustomerID = typSalesOrder.CustomerID
            'Insert the Cash Receipt
            If typSalesOrder.InvoiceID > 0 Then
                'We have an actual invoice

                Dim tblDataset As DataSet
                strSQL = "SELECT InvoiceNo, StatusID FROM FMS_InvoiceHeader WHERE ID = " & typSalesOrder.InvoiceID
                tblDataset = typConnection.dbcConnector.GetDataSet(strSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(tblDataset)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                        Return False
                    Case TrueFalseErrorType.False

                        strInvoiceNo = CStr(tblDataset.Tables(0).Rows(0)("InvoiceNo"))
                        typSalesOrder.DepositDetails.PaymentReference = strInvoiceNo
                        'Check if the invoice has been allocated, if not then allocate the deposits
                        If tblDataset.Tables(0).Rows(0)("StatusID") = clsParamVar.GetID(typConnection, "INVOICE_STATUS", 0, ManageParameters.ReturnTypes.NumField1) Then
                            Dim typInvoiceUpdate As cls_InvoiceUpdate = clsInvoiceUpdate.GetInvoiceUpdateFromInvoice(typSalesOrder.InvoiceID, typConnection)
                            strSQL = clsInvoiceUpdate.GetSQL_Save_InvoiceUpdate(typInvoiceUpdate, typConnection)
                            bOK = (strSQL <> "")
                            If bOK Then
                                bOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                            End If
                            If bOK Then
                                'Allocate deposits to the invoice
                                bOK = clsInvoiceUpdate.AllocateDepositsToInvoice(typInvoiceUpdate, typConnection)
                            End If
                            If bOK = False Then
                                'Deposit alocate failed or the insert of the InvoiceUpdate failed.
                                Return bOK
                            End If
                        End If

                        'Get an existing debtor transaction for invoice 
                        Dim typExistingInvoice As cls_DebtorTransaction
                        'Get the document ref type of invoice.
                        Dim lDebtorTransactionID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", 1, ManageParameters.ReturnTypes.NumField1)
                        'Get the debtor Transaction for the invoice.
                        typExistingInvoice = clsDebtorTransaction.GetDebtorTransaction(lDebtorTransactionID, typSalesOrder.InvoiceID, typSalesOrder.DepositDetails.ReceiptDate, typConnection)

                        dtNewDueDate = typExistingInvoice.DueDate
                        cNewAmount = typExistingInvoice.ClosingBalanceAmount

                        'Populate the Invoice details with the Deposit Amount.
                        ReDim typSalesOrder.DepositDetails.Details(0)
                        typSalesOrder.DepositDetails.Details(0) = New cls_FMS_CashReceiptsLines
                        typSalesOrder.DepositDetails.Details(0).DocRefID = typSalesOrder.InvoiceID
                        typSalesOrder.DepositDetails.Details(0).DocRefTypeID = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", 1, ManageParameters.ReturnTypes.NumField1)  'Invoice
                        typSalesOrder.DepositDetails.Details(0).AmountPaid = typSalesOrder.DepositDetails.TotalAmount
                        typSalesOrder.DepositDetails.Details(0)._OriginalAmount = typSalesOrder.TotalAmount
                        typSalesOrder.DepositDetails.Details(0)._OpeningBalance = cNewAmount
                        typSalesOrder.DepositDetails.Details(0)._OriginalDate = typSalesOrder.InvoiceDate
                        typSalesOrder.DepositDetails.Details(0)._DueDate = dtNewDueDate
                        ' The whole deposit is allocated to this one line, so no cash is left
                        ' unallocated. For example, an outstanding balance of 1000 and a deposit
                        ' of 250 leave a closing balance of 750.
                        typSalesOrder.DepositDetails.Details(0)._ClosingBalance = cNewAmount - typSalesOrder.DepositDetails.TotalAmount
                        typSalesOrder.DepositDetails.Details(0)._DebtorID = typSalesOrder.CustomerID
                        typSalesOrder.DepositDetails.UnAllocatedCash = 0

                    ' No invoice row for InvoiceID means there is nothing to pay against.
                    Case TrueFalseErrorType.True
                        Return False
                End Select

            Else
                'Add a pro forma invoice record.
                Dim tblHeader As New clsInvoiceHeader
                If typSalesOrder.ProFormaInvoiceID = 0 Then
                    If Not clsPreInvoice_SalesOrder.ReserveProFormaInvoiceNumber(typSalesOrder, typConnection, True) Then
                        'Error from Reserve Pro Forma, Exception logged in the function.
                        Return False
                    End If
                End If
                tblHeader.GetDetails(typSalesOrder.ProFormaInvoiceID, strInvoiceNo, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                typSalesOrder.DepositDetails.ProFormaInvoiceID = typSalesOrder.ProFormaInvoiceID
                typSalesOrder.DepositDetails.PaymentReference = strInvoiceNo
            End If
            strSQL = clsCashReceipt.GetSQL_InsertCashReceipt(typSalesOrder.DepositDetails, True, typSalesOrder.DepositDetails.GLPeriodID, typConnection)
            'Insert the movements....
            Dim typGLPeriod As New cls_FMS_GL_Calendar
            ' The receipt date must fall in a GL period found for debtors receipts. Otherwise
            ' nothing built in this method is executed.
            bOK = clsGL_CalendarFunction.GetGLPeriodID(typSalesOrder.DepositDetails.ReceiptDate, typGLPeriod, True, typConnection, eGLPeriodStatusField.DebtorsReceiptsStatus)
            If Not bOK Then Return False
            ' The deposit is posted as a negative receipts movement; for example, a deposit of 250
            ' is passed as -250 to both the monthly and yearly movements.
            Dim typMonthlyMovement As cls_DebtorMonthlyMovement = clsDebtorMonthlyMovement.GetUpdateMonthlyMovementAmount(typSalesOrder.CustomerID, typGLPeriod.ID, typSalesOrder.DepositDetails.TotalAmount * -1, eDebtorUpdateMovementTypes.Receipts, typConnection, typSalesOrder.CurrencyID)
            Dim typYearlyMovement As cls_YearlyMovement = clsDebtorYearlyMovement.GetUpdateYearlyMovementAmount(typSalesOrder.CustomerID, typGLPeriod.ID, typSalesOrder.DepositDetails.TotalAmount * -1, eDebtorUpdateMovementTypes.Receipts, typConnection, typSalesOrder.CurrencyID)

            strSQL &= clsDebtorMonthlyMovement.GetSQL_Save_MonthlyMovement(typMonthlyMovement, typConnection) & vbNewLine & vbNewLine
            strSQL &= clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(typYearlyMovement, True, typConnection) & vbNewLine & vbNewLine

            Return (typConnection.dbcConnector.ExecTransaction(strSQL))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Turns a forecast order into an Entered order. Only forecast orders that are not locked are
    ''' accepted.
    ''' </summary>
    Public Shared Function ConfirmForecast(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim fOK As Boolean
        Dim strSQL As String = ""
        Try
            Dim typSalesOrder As cls_SalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection, True)
            ' Lines are loaded here so that ReApplyCommittments below gets the order together with
            ' its lines.
            typSalesOrder.SalesOrderLines = clsSalesOrderLine.GetSalesOrderLines(lSalesOrderID, typConnection)
            If Not typSalesOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Forecast, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_8", MsgBoxStyle.Exclamation)
                Return False
            End If
            'Check for Locks
            Dim strMsg As String = ""
            ' Anything other than a clear False, including an error from the lock check, is
            ' treated as locked.
            If clsRecordLock.CheckLock(_lLockTypeID, lSalesOrderID, False, typConnection, strMsg) <> TrueFalseErrorType.False Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' If the transaction cannot be started, every step is skipped and the failure path
            ' rolls back and logs.
            fOK = typConnection.dbcConnector.BeginTransaction()

            strSQL = "UPDATE SalesOrder SET OperationalStatusID = " & clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Entered, typConnection)
            strSQL &= " WHERE ID = " & lSalesOrderID
            If fOK Then fOK = typConnection.dbcConnector.ExecTransaction(strSQL)

            If fOK Then
                ' The status passed here is still the forecast status read at load time. This must
                ' run before the in-memory status is changed below, or the rollback would not
                ' target the commitments made under the forecast status.
                strSQL = clsSalesOrderLine.GetSQL_RollbackCommitments(lSalesOrderID, 0, typSalesOrder.OperationalStatusID, typConnection)
                fOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' This is set only after the rollback SQL is built, so that ReApplyCommittments works
            ' from the Entered status. The database row was already updated in the same
            ' transaction.
            typSalesOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Entered, typConnection)

            If fOK Then
                fOK = ReApplyCommittments(typSalesOrder, False, typConnection)
            End If

            If fOK Then
                fOK = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not fOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            Else
                ' This runs only after the commit, outside the transaction, so a failure here
                ' returns False while the order stays confirmed.
                fOK = clsSalesOrderMakeProduct.ChangeStatusOfAssocMasterBatches(typSalesOrder, True, typConnection)
            End If

            Return fOK

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Inserts the back order with despatch, invoicing and negative allowance all off.
    ''' bFromBackOrder keeps it inside the caller's transaction. Returns an empty string on failure.
    ''' </summary>
    Public Shared Function CreateBackOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As String
        Dim strBackOrderNo As String = ""
        Try
            strBackOrderNo = InsertSalesOrder(PopulateBackOrder(typSalesOrder, typConnection), False, False, False, True, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strBackOrderNo
    End Function

End Class
