' Converts sales orders at a chosen financial status into invoices in bulk, hands the invoice IDs
' to printing and emailing, and supplies freight apportionment and order-status helpers.
' BulkInvoiceOrders loads each order, reusing a cached copy only while its last-updated stamp
' matches the database, invoices it through UpdateSalesOrder, then raises PrintingStarted once
' with all invoices to print and passes the email list to the email log.
' ApportionOnCostFreightToLines spreads a freight total, optionally taken from
' GetTotalOnCostFreight, over the undeleted lines by weight, volume, value or quantity.
' MakeToOrder raises manufacturing jobs for make items, and HasConsignment and HasManifest look up
' transport rows by order ID.
Partial Public Class clsSalesOrder
    Implements AdvancedTextBox.iGetDetails

#Region "Event and Event Handler Declarations"

    Public Delegate Sub OrderUpdatedEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Delegate Sub InvoicePrintProcessedEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Handlers get the invoice IDs as keys; BulkInvoiceOrders sets every value to an empty string.
    ''' </summary>
    Public Delegate Sub PrintingStartedEventHandler(ByVal sender As Object, ByVal dicInvoicesToPrint As Dictionary(Of Long, String))
#End Region
    ''' <summary>
    ''' class used to pass the number of invoices to print and receive the number printed back
    ''' </summary>
    ''' <remarks></remarks>
    Public Class InvoiceArgs
        Inherits EventArgs

        ''' <summary>
        ''' A public writable field, so a handler can overwrite the count it was given.
        ''' </summary>
        Public NumInvoicesToPrint As Integer

        Public Sub New(ByVal iNumInvoices As Integer)
            NumInvoicesToPrint = iNumInvoices
        End Sub

    End Class
    ''' <summary>
    ''' Returns False at the first order UpdateSalesOrder fails, leaving earlier orders invoiced and
    ''' raising no print or email work. dicOrders is changed in place: orders not at the confirmed
    ''' status are removed from it, so afterwards it holds only the orders this call invoiced or
    ''' tried to invoice. The cache is read but never filled here.
    ''' </summary>
    Public Function BulkInvoiceOrders(ByVal dicOrders As Dictionary(Of Long, String), ByVal bAllowNegative As Boolean, ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As clsConnectionVars, Optional ByVal dicSalesOrderCache As Dictionary(Of Long, cls_SalesOrder) = Nothing) As Boolean
        Try
            Dim dicOrdersForPrinting As New Dictionary(Of Long, String)
            Dim dtTmpDate As Date
            Dim typTmpSalesOrder As cls_SalesOrder
            Dim lstInvoicedOrders As New List(Of Long)
            Dim lstSOIDtoDebtorID As New Dictionary(Of Long, Long)

            Dim lstEmailInvoices As New List(Of Long)

            ' Looked up once before the loop and used only to filter each customer's comms
            ' details.
            Dim lEMailExportMailingtypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", 1, CType(4, ManageParameters.ReturnTypes), False)

            ' With no cache supplied every order is fetched from the database.
            If dicSalesOrderCache Is Nothing Then dicSalesOrderCache = New Dictionary(Of Long, cls_SalesOrder)

            For Each lSosoID As Long In dicOrders.Keys

                If dicSalesOrderCache.ContainsKey(lSosoID) = True Then
                    typTmpSalesOrder = dicSalesOrderCache(lSosoID)

                    ' A cached order is reused only while its LastUpdated equals the stored stamp;
                    ' any difference, such as an edit since caching, reloads the full detail.
                    dtTmpDate = GetSalesOrderLastUpdated(lSosoID, typConnection)
                    If dicSalesOrderCache(lSosoID).LastUpdated <> dtTmpDate Then typTmpSalesOrder = GetSalesOrderDetail(lSosoID, typConnection)
                Else
                    ' get the details of the Sales Order
                    typTmpSalesOrder = GetSalesOrderDetail(lSosoID, typConnection)
                End If


                ' Set on every order, cached or fresh, before the status check.
                typTmpSalesOrder._CreateBackOrder = False

                ' check the Financial Status,if it is confirmed then convert the order to an invoice
                If typTmpSalesOrder.FinancialStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_FINANCIAL_STATUS", 2, CType(4, ManageParameters.ReturnTypes), False) Then

                    ' Today carries the date with no time part.
                    typTmpSalesOrder.InvoiceDate = Today

                    ' convert order to an invoice
                    If UpdateSalesOrder(typTmpSalesOrder, False, True, True, bAllowNegative, typConnection, False, False, Nothing, Nothing, False, 0) = False Then Return False

                    If lstSOIDtoDebtorID.ContainsKey(typTmpSalesOrder.CustomerID) = False Then

                        ' The filter is built by joining the numeric customer and mailing-type IDs
                        ' into the text.
                        Dim typCommsDetail As cls_DebtorCommsDetails = clsDebtorCommsDetails.GetDebtorCommsDetailsForInvoice(" Where DebtorID = " & typTmpSalesOrder.CustomerID & " and ExportMailingtypeID = " & lEMailExportMailingtypeID, typConnection)

                        ' Delivery method 1 and any unlisted method go to print only, 8 goes to
                        ' both print and email, and 4 goes to email only. A repeated InvoiceID
                        ' makes Dictionary.Add throw, which ends in the Catch and a False result.
                        Select Case clsParamVar.GetEnum(typConnection, "INVOICE_METHOD", typCommsDetail.DeliveryMethodID, CType(4, ManageParameters.ReturnTypes), False)
                            Case 1
                                dicOrdersForPrinting.Add(typTmpSalesOrder.InvoiceID, "")
                            Case 8
                                dicOrdersForPrinting.Add(typTmpSalesOrder.InvoiceID, "")
                                lstEmailInvoices.Add(typTmpSalesOrder.InvoiceID)
                            Case 4
                                lstEmailInvoices.Add(typTmpSalesOrder.InvoiceID)
                            Case Else
                                dicOrdersForPrinting.Add(typTmpSalesOrder.InvoiceID, "")
                        End Select
                    End If
                Else
                    ' Collected here and removed after the loop, because removing keys while
                    ' enumerating dicOrders.Keys would throw.
                    lstInvoicedOrders.Add(lSosoID)
                End If

                ' Raised once per order whether or not it was invoiced, so a progress handler can
                ' count every order processed.
                RaiseEvent OrderUpdated(Me, New EventArgs)
            Next

            For Each lOrderID As Long In lstInvoicedOrders
                dicOrders.Remove(lOrderID)
            Next

            ' Printing starts only after every order has been invoiced, and with one batch of
            ' invoice IDs.
            If dicOrdersForPrinting.Count > 0 Then
                ' start printing invoices
                RaiseEvent PrintingStarted(Me, dicOrdersForPrinting)
            End If


            If lstEmailInvoices.Count > 0 Then
                ' Email-only invoices are neither printed nor sent when this module check fails.
                If clsModulesInstalled.IsModuleInst(CType(14, ICS_Enums.enumICSModules), typConnection, False) = True Then
                    Dim typEmailInvoice As New clsEmailLog.Invoice(typConnection)
                    typEmailInvoice.EmailInvoice(lstEmailInvoices)
                End If
            End If


            Return True

        Catch ex As Exception
            ' Any exception is reported and the function falls through to return False.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Relays a print-completed notice as InvoicePrintProcessed; errors go through the instance
    ''' connection field, not a parameter.
    ''' </summary>
    Private Sub InvoicePrintedEvent(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            RaiseEvent InvoicePrintProcessed(Me, New EventArgs)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Gets the ordered quantitys for despatches (including backorders)
    ''' </summary>
    ''' <returns>Dataset containing the ordered quantities</returns>
    ''' <remarks>doesn't consider any voucher made for the quantities ordered. Gets the QtyShipped - i.e. what's already been despatched</remarks>
    Public Shared Function GetOrigQtysDespatched(ByVal sOrderNo As String, ByVal lCurrrentOrderID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        ' Created before the Try so the caller still gets an empty DataSet if the query throws.
        Dim dstOrdered As New DataSet
        Try
            Dim strSQLQuery As String

            ' Sums QtyShipped over earlier orders sharing this order number, one row per distinct
            ' UOM, price, tax, product, promotion and product group.
            strSQLQuery = "SELECT SUM(SalesOrderLine.QtyShipped) AS QtyShipped "
            strSQLQuery = strSQLQuery & ", ProdAltUOM.UOMID  AS ParamUOMID "
            strSQLQuery = strSQLQuery & ", SalesOrderLine.UnitPrice "
            strSQLQuery = strSQLQuery & ", SalesOrderLine.TaxID "
            strSQLQuery = strSQLQuery & ", SalesOrderLine.ProductID "
            strSQLQuery = strSQLQuery & ", SalesOrderLine.PromotionPriceID "
            strSQLQuery = strSQLQuery & ", Product.ProductGroupID "
            ' A constant 0 ID column is returned with every row.
            strSQLQuery = strSQLQuery & ", 0 AS ID "
            strSQLQuery = strSQLQuery & " FROM SalesOrder "
            strSQLQuery = strSQLQuery & " INNER JOIN SalesOrderLine ON SalesOrderLine.SalesOrderID = SalesOrder.ID "
            strSQLQuery = strSQLQuery & " INNER JOIN Product ON Product.ID = SalesOrderLine.ProductID "
            strSQLQuery = strSQLQuery & " INNER JOIN ProdAltUOM ON ProdAltUOM.ID = SalesOrderLine.ProductUOMID "
            ' The order number is passed through Str2SQL before being joined into the query.
            strSQLQuery = strSQLQuery & " WHERE SalesOrder.OrderNo = " & typConnection.dbcConnector.Str2SQL(sOrderNo)
            ' Only orders in one of three physical statuses count towards the shipped totals.
            strSQLQuery = strSQLQuery & " AND SalesOrder.OperationalStatusID IN(" & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 6, CType(4, ManageParameters.ReturnTypes), False)
            strSQLQuery = strSQLQuery & ", " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 10, CType(4, ManageParameters.ReturnTypes), False)
            strSQLQuery = strSQLQuery & ", " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 7, CType(4, ManageParameters.ReturnTypes), False)
            strSQLQuery = strSQLQuery & ")"
            ' Only orders with a lower ID than the current one are included, so the current
            ' order's own shipments are left out.
            strSQLQuery = strSQLQuery & " AND SalesOrder.ID < " & lCurrrentOrderID
            strSQLQuery = strSQLQuery & " AND QtyShipped <> 0 "
            strSQLQuery = strSQLQuery & " GROUP BY SalesOrderLine.ProductUOMID, ProdAltUOM.UOMID, SalesOrderLine.UnitPrice "
            strSQLQuery = strSQLQuery & ", SalesOrderLine.TaxID, SalesOrderLine.ProductID, SalesOrderLine.PromotionPriceID, Product.ProductGroupID"

            dstOrdered = typConnection.dbcConnector.GetDataSet(strSQLQuery)
            ' Only the error result is reported; an empty result is returned as it is.
            If typConnection.dbcConnector.DatasetIsEmpty(dstOrdered) = CType(-1, DBConnector.TrueFalseErrorType) Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dstOrdered
    End Function

    ''' <summary>
    ''' Writes OnCostFreight onto the lines of the ByRef order. When bGetFreightTotal is True the
    ''' passed total is ignored and replaced by the order's cost-freight extra charges. Lines are
    ''' walked twice and the second pass relies on the same order and count of undeleted lines as
    ''' the first.
    ''' </summary>
    Public Shared Sub ApportionOnCostFreightToLines(ByRef typSalesOrder As cls_SalesOrder, ByVal decTotalOnCostFreight As Decimal, ByVal bGetFreightTotal As Boolean, ByVal typConnection As clsConnectionVars)

        Dim decTotalWeight As Decimal = 0
        Dim decTotalVolume As Decimal = 0
        Dim decTotalValue As Decimal = 0
        Dim decTotalQty As Decimal = 0
        Dim decPercentage As Decimal = 0
        Dim strApportionmentMethod As String = "WGT"
        Dim decApportionedTotal As Decimal = 0
        Dim iLinesProcessed As Integer = 0
        Dim iInitialLineCount As Integer = 0

        ' set the total to the total freight/comment charge
        If bGetFreightTotal Then decTotalOnCostFreight = GetTotalOnCostFreight(typSalesOrder, typConnection)

        Try
            ' Loop round the UNDELETED order lines, adding up the values necessary to establish the apportionment method and quantities
            For Each typLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                ' Nothing entries are skipped in both passes and do not count as lines.
                If typLine Is Nothing = False Then
                    If typLine._IsDeleted = False Then
                        decTotalWeight = decTotalWeight + typLine.TotalWeight
                        decTotalVolume = decTotalVolume + typLine.TotalVolume
                        decTotalValue = decTotalValue + typLine.LineTotal
                        decTotalQty = decTotalQty + typLine.QtyOrdered
                        iInitialLineCount = iInitialLineCount + 1
                        ' Existing line freight is summed only to tell whether there is anything
                        ' to redo or clear.
                        decApportionedTotal = decApportionedTotal + typLine.OnCostFreight
                    Else
                        ' Deleted lines are zeroed so they keep no share of the freight.
                        typLine.OnCostFreight = 0
                    End If
                End If
            Next
            ' If lines carry freight but the new total is zero the method carries on and resets
            ' every line to zero.
            If decApportionedTotal = 0 And decTotalOnCostFreight = 0 Then Exit Sub
            ' Establish the method to use to apportion by
            strApportionmentMethod = "WGT"
            ' Weight is preferred; volume, then value, then quantity are used only when every
            ' earlier measure totals zero.
            If decTotalWeight = 0 Then
                If decTotalVolume <> 0 Then
                    strApportionmentMethod = "VOL"
                ElseIf decTotalValue <> 0 Then
                    strApportionmentMethod = "VAL"
                Else
                    strApportionmentMethod = "QTY"
                End If
            End If
            ' Apportion the total by the appropriate method to each line
            decApportionedTotal = 0

            For Each typLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                If typLine Is Nothing = False Then
                    If typLine._IsDeleted = False Then
                        iLinesProcessed = iLinesProcessed + 1
                        decPercentage = 0
                        Select Case strApportionmentMethod
                            Case "WGT" : decPercentage = typLine.TotalWeight / decTotalWeight
                            Case "VOL" : decPercentage = typLine.TotalVolume / decTotalVolume
                            Case "VAL" : decPercentage = typLine.LineTotal / decTotalValue
                            Case "QTY"
                                ' Only the quantity branch guards a zero total; with zero quantity
                                ' every percentage stays 0 and the last line takes the whole
                                ' amount.
                                If decTotalQty <> 0 Then decPercentage = typLine.QtyOrdered / decTotalQty
                        End Select
                        ' Example: 10.00 over three lines of equal weight gives 3.33 each, running
                        ' total 9.99, and the last-line step adds 0.01 to make 3.34.
                        typLine.OnCostFreight = Math.Round(Decimal.Multiply(decTotalOnCostFreight, decPercentage), 2)
                        decApportionedTotal = decApportionedTotal + typLine.OnCostFreight

                        ' sort out if rounding errors have caused it to over apportion.
                        If decTotalOnCostFreight > 0 And decApportionedTotal > decTotalOnCostFreight Then
                            typLine.OnCostFreight = typLine.OnCostFreight - (decApportionedTotal - decTotalOnCostFreight)
                            decApportionedTotal = decTotalOnCostFreight
                        End If
                        ' The same trim for a negative total, where rounding overshoots downwards.
                        If decTotalOnCostFreight < 0 And decApportionedTotal < decTotalOnCostFreight Then
                            typLine.OnCostFreight = typLine.OnCostFreight - (decApportionedTotal - decTotalOnCostFreight)
                            decApportionedTotal = decTotalOnCostFreight
                        End If
                        ' The last undeleted line takes any remaining difference so the lines sum
                        ' exactly to the total.
                        If iLinesProcessed = iInitialLineCount And decApportionedTotal <> decTotalOnCostFreight Then
                            typLine.OnCostFreight = typLine.OnCostFreight + (decTotalOnCostFreight - decApportionedTotal)
                            decApportionedTotal = decTotalOnCostFreight
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' An exception leaves earlier lines updated and later ones unchanged.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Adds OnCostTotal for charges flagged as both cost and freight. An exception returns the sum
    ''' built so far.
    ''' </summary>
    Public Shared Function GetTotalOnCostFreight(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As Decimal
        GetTotalOnCostFreight = 0
        Try
            For Each typExtraCharge As cls_SalesOrderExtraCharge In typSalesOrder.SalesOrderExtraCharges
                If typExtraCharge._IsCost = CType(1, DBConnector.YesNoType) And typExtraCharge._IsFreight = CType(1, DBConnector.YesNoType) Then
                    GetTotalOnCostFreight = GetTotalOnCostFreight + typExtraCharge.OnCostTotal
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when nothing needs making, either because there is no order type or because the
    ''' type is not make-to-order. Returns False if any job fails or an exception occurs; a failed
    ''' line does not stop the remaining lines.
    ''' </summary>
    Public Shared Function MakeToOrder(ByVal typConnection As clsConnectionVars, ByVal typSalesOrder As cls_SalesOrder, ByVal bWithinTxn As Boolean, ByVal bInvoicedQty As Boolean) As Boolean
        Dim bMFGJobCreated As Boolean = True
        Try
            Dim typProduct As New cls_Product
            Dim lngWOResId As Long = 0
            ' get the mfg default workorder resolution reference
            lngWOResId = typSalesOrder.NumField1
            ' if not an order type then do not create an mfg job
            If typSalesOrder.OrderTypeID = 0 Then Return True
            'if make to order is not ticked for the ordertype then do not create an mfg job
            If clsSalesOrderTypeVar.MakeToOrderOrderType(typConnection, CStr(typSalesOrder.OrderTypeID)) = False Then Return True
            Dim decOrderQty As Decimal
            For Each typLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                decOrderQty = typLine.QtyOrdered
                'if invoiced quantity.. only create an mfg job for qty that is being invoiced
                If bInvoicedQty = True Then decOrderQty = typLine.QtyShipped
                ' Zero and negative quantities create no job.
                If decOrderQty > 0 Then
                    'check if the product is a make item
                    If clsProduct.GetProduct(typConnection, typLine.ProductID, False, False).MakeItem = CType(0, DBConnector.YesNoType) Then Continue For
                    ' create an mfg job
                    If clsMFGJob.MakeProduct(typConnection, typLine.ProductID, decOrderQty, typSalesOrder.WarehouseID, typSalesOrder.MFGWarehouseID, typLine.ID, lngWOResId, True, bWithinTxn, True) = False Then bMFGJobCreated = False
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Reported errors still give a False result so the caller can react.
            bMFGJobCreated = False
        End Try
        Return bMFGJobCreated
    End Function

    ''' <summary>
    ''' Declared with no return type, so the Boolean comes back as Object. An unsaved order, ID zero
    ''' or less, returns False with no query. Only the empty result gives False; any other result,
    ''' including an error, gives True.
    ''' </summary>
    Public Shared Function HasConsignment(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars)
        If typSalesOrder.ID <= 0 Then Return False
        Dim strSQL As String = "SELECT 1 FROM TMS_Consignment WHERE CustomerOrderID=" & typSalesOrder.ID
        Dim dstConsignment As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
        If typConnection.dbcConnector.DatasetIsEmpty(dstConsignment) = CType(1, DBConnector.TrueFalseErrorType) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Same rules as HasConsignment, but a match needs a manifest line on any consignment for this
    ''' order.
    ''' </summary>
    Public Shared Function HasManifest(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars)
        If typSalesOrder.ID <= 0 Then Return False
        Dim strSQL As String = "SELECT 1 FROM TMS_ManifestLine WHERE ConsignmentID in (SELECT id FROM TMS_Consignment WHERE CustomerOrderID=" & typSalesOrder.ID & ")"
        Dim dstConsignment As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
        If typConnection.dbcConnector.DatasetIsEmpty(dstConsignment) = CType(1, DBConnector.TrueFalseErrorType) Then Return False
        Return True
    End Function

End Class
