' Builds T-SQL batches as strings for two jobs: detaching a sales order or purchase credit from an
' invoice, and moving documents that point at an old invoice so they point at a new one. The
' builders return SQL and do not run it, so the caller must execute the string. The one exception
' is the sales order rollback, which reads the database while building to find the stock returns
' to reverse. Each method catches its own errors, swaps its text for a LogCriticalError call and
' reports through chlHandler.Err_Handler. The rollback methods cache parameter-derived status IDs
' in shared fields. The consolidated replace methods match invoice lines by NumField7, and the
' detail methods match the invoice header by NumField4.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports AdvancedTextBox
Imports CommonLibrary

Partial Public Class clsInvoice
       Implements iGetDetails, IDisposable

       ''' <summary>
       ''' Returns an UPDATE that detaches the sales order referenced by the invoice header's
       ''' NumField1 and resets its statuses. For a credit note it first queries the order's
       ''' CreditStock flag. When that flag is Yes, it reads every STOCKRETURN transaction for the
       ''' order now and appends reversing inserts, so the batch reflects the returns that exist
       ''' when it is built, not when it runs.
       ''' </summary>
       Public Shared Function GetSQL_RollbackSalesOrder(ByVal lInvoiceID As Long, ByVal bIsCreditNote As Boolean, ByVal typConnection As clsConnectionVars) As String

           Dim sSQL As String = ""
           ' Stays False for ordinary invoices, and for credit notes whose lookup finds no row, so
           ' no stock reversal is appended in those cases.
           Dim bCreditStock As Boolean
           Dim dsInvoice As DataSet
           Dim sSQL_Cr_Transaction As String
           ' Remains 0 unless the credit note lookup finds a row; it is only used when
           ' bCreditStock is True, which needs that same row.
           Dim lSalesOrderID As Long
           Dim dsTransaction As DataSet
           Dim wmsTransaction As cls_WMS_StockTransaction
           Dim sWhere As String = ""

           Try
               'First things first, does this invoice wholly or partly contain credit for stock? [Has been or will be returned from client]
               sSQL_Cr_Transaction = ""
               '#########Set the financial Statuses
               If _lSalesOrdPricedStatusID = 0 Then
                   ' The three IDs are loaded together, but only the priced ID is checked as the
                   ' "not loaded" marker. If that first lookup resolves to 0 (Val yields 0 for
                   ' non-numeric text), all three lookups run again on every call.
                   _lSalesOrdPricedStatusID = Val(typConnection.prmParameters.GetParamID("SALES_ORDER_FINANCIAL_STATUS", ManageParameters.SearchParam_Types.NumField1, eSalesOrdFinancialStatus.Invoiced, ManageParameters.SearchParam_SortByTypes.ID))
                   _lSalesOrdCancelledFinStatusID = Val(typConnection.prmParameters.GetParamID("SALES_ORDER_FINANCIAL_STATUS", ManageParameters.SearchParam_Types.NumField1, eSalesOrdFinancialStatus.Cancelled, ManageParameters.SearchParam_SortByTypes.ID))
                   _lSalesOrdCancelledPhysStatusID = Val(typConnection.prmParameters.GetParamID("SALES_ORDER_PHYSICAL_STATUS", ManageParameters.SearchParam_Types.NumField1, eSalesOrdPhysicalStatus.Cancelled, ManageParameters.SearchParam_SortByTypes.ID))
               End If

               If bIsCreditNote = True Then
                   'Could have credit credit [bad stock], or credit for un-received stock [i.e. no stock to receive]
                   sSQL_Cr_Transaction = "SELECT SalesOrder.ID, CreditStock FROM SalesOrder "
                   ' The invoice ID filter sits in the ON clause, so the join yields the sales
                   ' order whose ID equals this header's NumField1. Only the first returned row is
                   ' read below.
                   sSQL_Cr_Transaction &= "INNER JOIN FMS_InvoiceHeader ON FMS_InvoiceHeader.ID = " & lInvoiceID
                   sSQL_Cr_Transaction &= " AND FMS_InvoiceHeader.NumField1 = SalesOrder.ID "
                   'Now let's grab that info

                   dsInvoice = typConnection.dbcConnector.GetDataSet(sSQL_Cr_Transaction)
                   ' DatasetIsEmpty is tri-state; only an explicit False reads the row, so True or
                   ' an error result leaves bCreditStock False and lSalesOrderID 0.
                   If typConnection.dbcConnector.DatasetIsEmpty(dsInvoice) = DBConnector.TrueFalseErrorType.False Then
                       ' With Option Strict Off this comparison of a DataRow Object to the enum is
                       ' late-bound; any value other than Yes gives False.
                       bCreditStock = (dsInvoice.Tables(0).Rows(0).Item("CreditStock") = DBConnector.YesNoType.Yes)
                       lSalesOrderID = dsInvoice.Tables(0).Rows(0).Item("ID")
                   End If
               End If

               'OK, set the sales order into the correct index
               sSQL = " UPDATE [SalesOrder] " & vbNewLine
               ' The SET list differs by document. A credit note cancels both the financial and
               ' the operational status. An invoice only moves the financial status to the
               ' invoiced value and leaves OperationalStatusID unchanged.
               sSQL &= " SET " & vbNewLine
               If bIsCreditNote = True Then
                   'Credit Note (client has returned stock for credit note)
                   sSQL &= "  [SalesOrder].[FinancialStatusID] = " & _lSalesOrdCancelledFinStatusID & vbNewLine
                   sSQL &= ", [SalesOrder].[OperationalStatusID] = " & _lSalesOrdCancelledPhysStatusID & vbNewLine
               Else
                   'Invoice for sales order
                   sSQL &= "  [SalesOrder].[FinancialStatusID] = " & _lSalesOrdPricedStatusID & vbNewLine
               End If
               ' Both branches clear InvoiceID to 0, which detaches the order from the invoice
               ' being rolled back.
               sSQL &= ", [SalesOrder].[InvoiceID] = 0 " & vbNewLine
               sSQL &= " FROM " & vbNewLine
               ' The derived table holds at most the single header row for this invoice, so the
               ' join updates only the sales order its NumField1 points to. If the header does not
               ' exist, the UPDATE touches no rows.
               sSQL &= " ( " & vbNewLine
               sSQL &= "   SELECT " & vbNewLine
               sSQL &= "     [ID] " & vbNewLine
               sSQL &= "    ,[NumField1] " & vbNewLine 'This is the actual link back to the sales order
               sSQL &= "   FROM " & vbNewLine
               sSQL &= "       [FMS_InvoiceHeader] " & vbNewLine
               sSQL &= "   WHERE " & vbNewLine
               sSQL &= "   [ID] = " & lInvoiceID & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               sSQL &= " INNER JOIN " & vbNewLine
               sSQL &= " [SalesOrder] " & vbNewLine
               sSQL &= " ON [Invoice].NumField1 = SalesOrder.[ID] " & vbNewLine

               'So let's change the statuses of any bad or missing stock!
               'OK, Now if this sales order is invoiced for good stock item(s), then there will be a credit change in the stock - getting credited the "good" stock charge-out.
               If bCreditStock = True Then
                   'There have been no lines in manufacture so here we want to check for credit transactions already posted and then void them out
                   'NOTE THERE CAN BE NESTED REMAKES to replace a single stock item into multiples so we need to grab all transactions referenced by the sales order - NOT just the original item on the invoice.
                   sWhere = " WHERE TransactionType = " & StockTransType.STOCKRETURN & " AND ReferenceID = " & lSalesOrderID
                   ' The filter is by ReferenceID = sales order ID, so returns from nested remakes
                   ' under the same order are all included, not just the invoiced item.
                   sSQL_Cr_Transaction = clsStockTransaction.GetSQL_WMS_StockTransaction(typConnection, sWhere)
                   ' This query runs immediately, unlike the rest of the method, which only builds
                   ' text.
                   dsTransaction = typConnection.dbcConnector.GetDataSet(sSQL_Cr_Transaction)
                   ' Emitted once, before the loop, because declaring the same variable again in
                   ' one batch is an error. It is emitted even when no transactions are found.
                   sSQL &= "DECLARE @TransactionID AS Bigint " & vbNewLine
                   Dim iPos As Integer
                   ' Each transaction row adds an INSERT, an identity capture and an EXEC. For
                   ' example, two returns of 5 and 2 units produce two inserts of -5 and -2 that
                   ' are each applied.
                   For iPos = 0 To dsTransaction.Tables(0).Rows.Count - 1
                       wmsTransaction = clsStockTransaction.Populate_WMS_StockTransaction(dsTransaction, typConnection, iPos)

                       ' Negating both quantities makes the new row offset the original: a return
                       ' of Qty 3 / TransactionQty 3 is posted as -3 / -3.
                       wmsTransaction.Qty *= -1
                       wmsTransaction.TransactionQty *= -1

                       ' The insert text comes from the populated object, so the negated
                       ' quantities above must be set before this call.
                       sSQL &= clsStockTransaction.GetSQL_Insert_WMS_StockTransaction(wmsTransaction, typConnection)
                       'Direct link back....
                       sSQL &= " SET @TransactionID = @@IDENTITY " & vbNewLine
                       sSQL &= " EXEC dbo.ApplyStockTransaction @TransactionID " & vbNewLine
                       ' Only transactions tied to a package (PackageID above 0) update
                       ' WMS_Package; a zero or negative ID skips this.
                       If wmsTransaction.PackageID > 0 Then
                           ' Sets IsDespatched to 1 on the package of the reversed return.
                           sSQL &= " UPDATE WMS_Package SET IsDespatched = " & 1 & " WHERE ID = " & wmsTransaction.PackageID & vbNewLine
                       End If
                   Next
               End If

           Catch ex As Exception
               ' Any failure discards all SQL built so far, including part-built stock reversals.
               ' Executing the returned string then only logs the method name instead of running a
               ' partial update.
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           ' Single exit point, so callers always get either the built batch or the
           ' LogCriticalError call, never Nothing.
           Return sSQL
       End Function

       ''' <summary>
       ''' Purchase credit counterpart of the sales order rollback: it sets FinancialStatusID to the
       ''' invoiced status and clears InvoiceID on the purchase credit referenced by the header's
       ''' NumField1. It does no stock handling and touches no operational status.
       ''' </summary>
       Public Shared Function GetSQL_RollbackPurchaseCredit(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

           Dim sSQL As String = ""

           Try
               '#########Set the financial Statuses
               If _lPurchaseCreditPricedStatusID = 0 Then
                   ' Cached in a shared field after the first call; a value of 0 is treated as not
                   ' loaded, so the lookup runs on each call while it resolves to 0.
                   _lPurchaseCreditPricedStatusID = Val(typConnection.prmParameters.GetParamID("PURCHASE_CREDIT_FIN_STATUS", ManageParameters.SearchParam_Types.NumField1, ePurchaseCreditFinStatus.Invoiced, ManageParameters.SearchParam_SortByTypes.ID))
               End If

               'OK, set the purchase credit into the correct index
               sSQL = " UPDATE [PurchaseCredit] " & vbNewLine

               ' The status and the InvoiceID = 0 are set in one statement, so the credit cannot
               ' end up detached but still showing its old financial status.
               sSQL &= "   SET [PurchaseCredit].[FinancialStatusID] = " & _lPurchaseCreditPricedStatusID & vbNewLine
               sSQL &= "     , [PurchaseCredit].[InvoiceID] = 0 " & vbNewLine

               sSQL &= " FROM ( " & vbNewLine
               sSQL &= "     SELECT " & vbNewLine
               sSQL &= "         [ID] " & vbNewLine
               sSQL &= "        ,[NumField1] " & vbNewLine 'This is the actual link back to the purchase credit
               sSQL &= "     FROM [FMS_InvoiceHeader] " & vbNewLine
               sSQL &= "     WHERE [ID] = " & lInvoiceID & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               ' If the header row is missing or its NumField1 matches no purchase credit, the
               ' UPDATE affects zero rows without error.
               sSQL &= " INNER JOIN [PurchaseCredit] ON [Invoice].NumField1 = [PurchaseCredit].[ID] " & vbNewLine

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

       ''' <summary>
       ''' Returns two UPDATE statements that repoint consignments and consignment credit notes from
       ''' the old invoice to the new one. Both are matched through the old invoice's lines rather
       ''' than its header, since one invoice can carry many lines, each naming one document in
       ''' NumField1. The lines are not filtered by document type, so every line's NumField1 is
       ''' tried against both tables.
       ''' </summary>
       Public Shared Function GetSQL_ReplaceTMSDocumentInvoice(ByVal lOldInvoiceID As Long, ByVal lNewInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

           Dim sSQL As String = ""

           Try
               '###########Consignment
               sSQL &= " UPDATE [Consign] " & vbNewLine
               ' Only InvoiceID changes; the consignment's other fields, and the old invoice's own
               ' rows, are left as they are.
               sSQL &= " SET  [Consign].[InvoiceID] = " & lNewInvoiceID & vbNewLine
               sSQL &= " FROM " & vbNewLine
               sSQL &= " ( " & vbNewLine
               sSQL &= "   SELECT " & vbNewLine
               sSQL &= "     [ID] " & vbNewLine
               sSQL &= "    ,[NumField1] " & vbNewLine 'This is the actual link back to the consignment
               sSQL &= "   FROM " & vbNewLine
               ' Reading lines means an invoice with lines pointing at consignments 7 and 9
               ' repoints both, not just one.
               sSQL &= "       [FMS_InvoiceLines] " & vbNewLine
               sSQL &= "   WHERE " & vbNewLine
               sSQL &= "   [InvoiceHeaderID] = " & lOldInvoiceID & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               ' The alias Consign is the name the UPDATE clause above refers to, so the two must
               ' stay in step.
               sSQL &= " INNER JOIN [TMS_Consignment] AS [Consign] ON [Invoice].NumField1 = Consign.[ID] " & vbNewLine

               '###################CreditNOte
               sSQL &= " UPDATE [TMS_CNCredit] " & vbNewLine
               ' Runs in the same batch directly after the consignment update and uses the same
               ' old-invoice line set.
               sSQL &= " SET [TMS_CNCredit].[InvoiceID] = " & lNewInvoiceID & vbNewLine
               sSQL &= " FROM " & vbNewLine
               sSQL &= " ( " & vbNewLine
               sSQL &= "   SELECT " & vbNewLine
               sSQL &= "     [ID] " & vbNewLine
               sSQL &= "    ,[NumField1] " & vbNewLine 'This is the actual link back to the CreditNote
               sSQL &= "   FROM " & vbNewLine
               sSQL &= "       [FMS_InvoiceLines] " & vbNewLine
               sSQL &= "   WHERE " & vbNewLine
               sSQL &= "   [InvoiceHeaderID] = " & lOldInvoiceID & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               ' A line whose NumField1 matches no TMS_CNCredit row simply contributes nothing
               ' here.
               sSQL &= " INNER JOIN [TMS_CNCredit] ON [Invoice].NumField1 = TMS_CNCredit.[ID] " & vbNewLine

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

       ''' <summary>
       ''' Builds the WMS replacement for a consolidated invoice, where documents are linked per
       ''' invoice line. It calls Initialise first, then concatenates four updates: customer orders,
       ''' stock receipts, service charges and service credits. Each helper catches its own errors,
       ''' so one failing helper adds its LogCriticalError text while the others still contribute
       ''' their updates.
       ''' </summary>
       Public Shared Function GetSQL_ReplaceWMSConsolidatedInvoice(ByVal lOldInvoiceID As Long, ByVal lNewInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String = ""

           Try
               ' Runs on every call, before any of the four helpers build their text.
               clsWMS_Variables.Initialise(typConnection)

               '############ < Sales Order > ##########
               sSQL = GetSQL_ReplaceCustOrdStatusConsol(lOldInvoiceID, lNewInvoiceID, typConnection) & vbNewLine

               '############ < Receipt > ###########
               sSQL &= GetSQL_ReplaceReceiptStatusConsol(lOldInvoiceID, lNewInvoiceID, typConnection) & vbNewLine

               '############ < Service Charge Invoice > #########
               sSQL &= GetSQL_ReplaceServChargeStatusConsol(lOldInvoiceID, lNewInvoiceID, typConnection) & vbNewLine

               '############ < Service Credit Note > #########
               sSQL &= GetSQL_ReplaceServCreditStatusConsol(lOldInvoiceID, lNewInvoiceID, typConnection) & vbNewLine

           Catch ex As Exception
               ' Reached only if Initialise or the concatenation itself throws, since the helpers
               ' handle their own exceptions; the whole batch is then replaced.
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

       ''' <summary>
       ''' Repoints customer orders named by the old invoice's lines. Only lines whose NumField7
       ''' marks a customer order are used, so NumField1 is read as a CustomerOrder ID. For example,
       ''' lines tagged CustomerOrder with NumField1 12 and 15 move orders 12 and 15 to the new
       ''' invoice.
       ''' </summary>
       Private Shared Function GetSQL_ReplaceCustOrdStatusConsol(ByVal lOldInvoiceID As Long, _
                                                ByVal lNewInvoiceID As Long, _
                                                ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String

           sSQL = ""

           Try
               sSQL &= " UPDATE [CustomerOrder] " & vbNewLine
               sSQL &= "   SET [CustomerOrder].[InvoiceID] = " & lNewInvoiceID & vbNewLine

               sSQL &= " FROM " & vbNewLine
               sSQL &= " ( " & vbNewLine
               sSQL &= "   SELECT " & vbNewLine
               sSQL &= "     [ID] " & vbNewLine
               sSQL &= "    ,[NumField1] " & vbNewLine 'This is the actual link back to the customer order
               sSQL &= "   FROM [FMS_InvoiceLines] " & vbNewLine
               sSQL &= "   WHERE [InvoiceHeaderID] = " & lOldInvoiceID & vbNewLine
               ' Without this type filter, a line's NumField1 holding a receipt or service charge
               ' ID could match an unrelated customer order with the same number.
               sSQL &= " AND NumField7 = " & eWMS_DocumentType.CustomerOrder & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               sSQL &= " INNER JOIN [CustomerOrder] ON [Invoice].NumField1 = CustomerOrder.[ID] " & vbNewLine

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

       ''' <summary>
       ''' Same pattern as the customer order helper, but for lines tagged as stock receipts, whose
       ''' NumField1 is a StockOrder ID.
       ''' </summary>
       Private Shared Function GetSQL_ReplaceReceiptStatusConsol(ByVal lOldInvoiceID As Long, _
                                                ByVal lNewInvoiceID As Long, _
                                                ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String

           sSQL = ""

           Try
               sSQL &= " UPDATE [StockOrder] " & vbNewLine
               sSQL &= "   SET [StockOrder].[InvoiceID] = " & lNewInvoiceID & vbNewLine

               sSQL &= " FROM " & vbNewLine
               sSQL &= " ( " & vbNewLine
               sSQL &= "   SELECT " & vbNewLine
               sSQL &= "     [ID] " & vbNewLine
               sSQL &= "    ,[NumField1] " & vbNewLine 'This is the actual link back to the receipt
               sSQL &= "   FROM [FMS_InvoiceLines] " & vbNewLine
               sSQL &= "   WHERE [InvoiceHeaderID] = " & lOldInvoiceID & vbNewLine
               ' Filters on the line's NumField7 type tag; the detail variant tests NumField4 on
               ' the header instead.
               sSQL &= "   AND NumField7 = " & eWMS_DocumentType.StockReceipt & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               sSQL &= " INNER JOIN [StockOrder] ON [Invoice].NumField1 = StockOrder.[ID] " & vbNewLine

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

       ''' <summary>
       ''' Same pattern for lines tagged as service charges, repointing the matching
       ''' WMS_ServiceCharge rows.
       ''' </summary>
       Private Shared Function GetSQL_ReplaceServChargeStatusConsol(ByVal lOldInvoiceID As Long, _
                                                       ByVal lNewInvoiceID As Long, _
                                                       ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String

           sSQL = ""

           Try
               sSQL &= " UPDATE [WMS_ServiceCharge] " & vbNewLine
               sSQL &= "   SET [WMS_ServiceCharge].[InvoiceID] = " & lNewInvoiceID & vbNewLine

               sSQL &= " FROM " & vbNewLine
               sSQL &= " ( " & vbNewLine
               sSQL &= "   SELECT " & vbNewLine
               sSQL &= "     [ID] " & vbNewLine
               sSQL &= "    ,[NumField1] " & vbNewLine 'This is the actual link back to the serv charge
               sSQL &= "   FROM [FMS_InvoiceLines] " & vbNewLine
               sSQL &= "   WHERE [InvoiceHeaderID] = " & lOldInvoiceID & vbNewLine
               sSQL &= "   AND NumField7 = " & eWMS_DocumentType.ServiceCharge & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               ' Lines of other types were removed by the filter above, so only service charge IDs
               ' are joined here.
               sSQL &= " INNER JOIN [WMS_ServiceCharge] ON [Invoice].NumField1 = WMS_ServiceCharge.[ID] " & vbNewLine

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

       ''' <summary>
       ''' Same pattern for lines tagged as service credits, repointing the matching
       ''' WMS_ServiceCredit rows.
       ''' </summary>
       Private Shared Function GetSQL_ReplaceServCreditStatusConsol(ByVal lOldInvoiceID As Long, _
                                              ByVal lNewInvoiceID As Long, _
                                              ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String

           sSQL = ""

           Try
               sSQL &= " UPDATE [WMS_ServiceCredit] " & vbNewLine
               sSQL &= "   SET [WMS_ServiceCredit].[InvoiceID] = " & lNewInvoiceID & vbNewLine

               sSQL &= " FROM " & vbNewLine
               sSQL &= " ( " & vbNewLine
               sSQL &= "   SELECT " & vbNewLine
               sSQL &= "     [ID] " & vbNewLine
               sSQL &= "    ,[NumField1] " & vbNewLine 'This is the actual link back to the serv credit
               sSQL &= "   FROM [FMS_InvoiceLines] " & vbNewLine
               sSQL &= "   WHERE [InvoiceHeaderID] = " & lOldInvoiceID & vbNewLine
               sSQL &= "   AND NumField7 = " & eWMS_DocumentType.ServiceCredit & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               ' Zero matching lines produce an UPDATE that changes nothing, so the batch is still
               ' valid to run.
               sSQL &= " INNER JOIN [WMS_ServiceCredit] ON [Invoice].NumField1 = WMS_ServiceCredit.[ID] " & vbNewLine

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

       ''' <summary>
       ''' Detail-invoice counterpart of the consolidated method: the same four helpers are called
       ''' in the same order, but each matches the old invoice header rather than its lines. The
       ''' function has no As clause, so under Option Strict Off its String result is returned as
       ''' Object.
       ''' </summary>
       Public Shared Function GetSQL_ReplaceWMSDetailInvoice(ByVal lOldInvoiceID As Long, ByVal lNewInvoiceID As Long, ByVal typConnection As clsConnectionVars)
           'Invoice A is in some part or a whole replaced by Invoice B
           Dim sSQL As String = ""

           Try
               ' Like the consolidated path, it runs before the helpers build their text.
               clsWMS_Variables.Initialise(typConnection)

               '############ < Sales Order > ##########
               sSQL = GetSQL_ReplaceCustOrdStatusDetail(lOldInvoiceID, lNewInvoiceID, typConnection) & vbNewLine

               '############ < Receipt > ###########
               sSQL &= GetSQL_ReplaceReceiptStatusDetail(lOldInvoiceID, lNewInvoiceID, typConnection) & vbNewLine

               '############ < Service Charge Invoice > #########
               sSQL &= GetSQL_ReplaceServChargeStatusDetail(lOldInvoiceID, lNewInvoiceID, typConnection) & vbNewLine

               '############ < Service Credit Note > #########
               sSQL &= GetSQL_ReplaceServCreditStatusDetail(lOldInvoiceID, lNewInvoiceID, typConnection) & vbNewLine

           Catch ex As Exception
               ' Only covers errors outside the helpers, which trap their own; it replaces the
               ' whole batch with the log call.
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

       ''' <summary>
       ''' Header-level match: the single header row with the old ID is used only when its NumField4
       ''' marks a customer order, and its NumField1 is the order ID. Because the header has one
       ''' NumField4 value, at most one of the four detail helpers' updates can match, given
       ''' distinct document type values.
       ''' </summary>
       Private Shared Function GetSQL_ReplaceCustOrdStatusDetail(ByVal lOldInvoiceID As Long, _
                                               ByVal lNewInvoiceID As Long, _
                                               ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String

           sSQL = ""

           Try
               sSQL &= " UPDATE [CustomerOrder] " & vbNewLine
               sSQL &= "   SET [CustomerOrder].[InvoiceID] = " & lNewInvoiceID & vbNewLine

               sSQL &= " FROM " & vbNewLine
               sSQL &= " ( " & vbNewLine
               sSQL &= "   SELECT " & vbNewLine
               sSQL &= "     [ID] " & vbNewLine
               sSQL &= "    ,[NumField1] " & vbNewLine 'This is the actual link back to the customer order
               sSQL &= "   FROM " & vbNewLine
               sSQL &= "       [FMS_InvoiceHeader] " & vbNewLine
               sSQL &= "   WHERE " & vbNewLine
               sSQL &= "   [ID] = " & lOldInvoiceID & vbNewLine
               ' The detail path reads the document type from the header's NumField4, whereas the
               ' consolidated path uses each line's NumField7.
               sSQL &= " AND NumField4 = " & eWMS_DocumentType.CustomerOrder & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               sSQL &= " INNER JOIN [CustomerOrder] ON [Invoice].NumField1 = CustomerOrder.[ID] " & vbNewLine

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

       ''' <summary>
       ''' Header-level match for a stock receipt: it repoints the StockOrder named by the old
       ''' header's NumField1 when NumField4 marks a receipt.
       ''' </summary>
       Private Shared Function GetSQL_ReplaceReceiptStatusDetail(ByVal lOldInvoiceID As Long, _
                                                ByVal lNewInvoiceID As Long, _
                                                ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String

           sSQL = ""

           Try
               sSQL &= " UPDATE [StockOrder] " & vbNewLine
               sSQL &= "   SET [StockOrder].[InvoiceID] = " & lNewInvoiceID & vbNewLine

               sSQL &= " FROM " & vbNewLine
               sSQL &= " ( " & vbNewLine
               sSQL &= "   SELECT " & vbNewLine
               sSQL &= "     [ID] " & vbNewLine
               sSQL &= "    ,[NumField1] " & vbNewLine 'This is the actual link back to the receipt
               sSQL &= "   FROM [FMS_InvoiceHeader] " & vbNewLine
               sSQL &= "   WHERE [ID] = " & lOldInvoiceID & vbNewLine
               sSQL &= "   AND NumField4 = " & eWMS_DocumentType.StockReceipt & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               ' At most one StockOrder row is affected, since the derived table holds at most the
               ' one header row.
               sSQL &= " INNER JOIN [StockOrder] ON [Invoice].NumField1 = StockOrder.[ID] " & vbNewLine

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

       ''' <summary>
       ''' Header-level match for a service charge: it repoints the WMS_ServiceCharge named by the
       ''' old header's NumField1 when NumField4 marks a service charge.
       ''' </summary>
       Private Shared Function GetSQL_ReplaceServChargeStatusDetail(ByVal lOldInvoiceID As Long, _
                                                                   ByVal lNewInvoiceID As Long, _
                                                                   ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String

           sSQL = ""

           Try
               sSQL &= " UPDATE [WMS_ServiceCharge] " & vbNewLine
               sSQL &= "   SET [WMS_ServiceCharge].[InvoiceID] = " & lNewInvoiceID & vbNewLine

               sSQL &= " FROM " & vbNewLine
               sSQL &= " ( " & vbNewLine
               sSQL &= "   SELECT " & vbNewLine
               sSQL &= "     [ID] " & vbNewLine
               sSQL &= "    ,[NumField1] " & vbNewLine 'This is the actual link back to the serv charge
               sSQL &= "   FROM [FMS_InvoiceHeader] " & vbNewLine
               sSQL &= "   WHERE [ID] = " & lOldInvoiceID & vbNewLine
               sSQL &= "   AND NumField4 = " & eWMS_DocumentType.ServiceCharge & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               ' If the header's type tag is anything else, the derived table is empty and no row
               ' changes.
               sSQL &= " INNER JOIN [WMS_ServiceCharge] ON [Invoice].NumField1 = WMS_ServiceCharge.[ID] " & vbNewLine

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

       ''' <summary>
       ''' Header-level match for a service credit: it repoints the WMS_ServiceCredit named by the
       ''' old header's NumField1 when NumField4 marks a service credit.
       ''' </summary>
       Private Shared Function GetSQL_ReplaceServCreditStatusDetail(ByVal lOldInvoiceID As Long, _
                                                                  ByVal lNewInvoiceID As Long, _
                                                                  ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String

           sSQL = ""

           Try
               sSQL &= " UPDATE [WMS_ServiceCredit] " & vbNewLine
               sSQL &= "   SET [WMS_ServiceCredit].[InvoiceID] = " & lNewInvoiceID & vbNewLine

               sSQL &= " FROM " & vbNewLine
               sSQL &= " ( " & vbNewLine
               sSQL &= "   SELECT " & vbNewLine
               sSQL &= "     [ID] " & vbNewLine
               sSQL &= "    ,[NumField1] " & vbNewLine 'This is the actual link back to the serv credit
               sSQL &= "   FROM [FMS_InvoiceHeader] " & vbNewLine
               sSQL &= "   WHERE [ID] = " & lOldInvoiceID & vbNewLine
               sSQL &= "   AND NumField4 = " & eWMS_DocumentType.ServiceCredit & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               ' Shares the old-header filter with the other three detail helpers, so all four
               ' read the same row.
               sSQL &= " INNER JOIN [WMS_ServiceCredit] ON [Invoice].NumField1 = WMS_ServiceCredit.[ID] " & vbNewLine

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

       ''' <summary>
       ''' Changes only the sales order's InvoiceID to the new invoice; its status fields are left
       ''' as they are. The old header is only read, never updated, and no document type filter
       ''' applies.
       ''' </summary>
       Public Shared Function GetSQL_ReplaceSalesOrderInvoice(ByVal lOldInvoiceID As Long, ByVal lNewInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String
           'Move the sales order statuses from invoice A to invoice B and change the reference to Invoice B
           'DO NOT update invoice A as then you update the actual invoice info and links within the header itself!
           Dim sSQL As String = ""

           Try
               sSQL = " UPDATE [SalesOrder] " & vbNewLine
               ' The new invoice ID is written as given, with no check that such an invoice
               ' exists.
               sSQL &= " SET [SalesOrder].[InvoiceID] = " & lNewInvoiceID & vbNewLine
               sSQL &= " FROM " & vbNewLine
               sSQL &= " ( " & vbNewLine
               sSQL &= "   SELECT " & vbNewLine
               sSQL &= "     [ID] " & vbNewLine
               sSQL &= "    ,[NumField1] " & vbNewLine 'This is the actual link back to the sales order
               sSQL &= "   FROM [FMS_InvoiceHeader] " & vbNewLine
               sSQL &= "   WHERE [ID] = " & lOldInvoiceID & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               sSQL &= " INNER JOIN " & vbNewLine
               sSQL &= " [SalesOrder] " & vbNewLine
               ' A missing old header or an unmatched NumField1 gives a zero-row update rather
               ' than an error.
               sSQL &= " ON [Invoice].NumField1 = SalesOrder.[ID] " & vbNewLine

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

       ''' <summary>
       ''' Purchase credit counterpart: it repoints InvoiceID on the credit named by the old
       ''' header's NumField1 and changes nothing else. The old header is only read.
       ''' </summary>
       Public Shared Function GetSQL_ReplacePurchaseCreditInvoice(ByVal lOldInvoiceID As Long, ByVal lNewInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String
           'Move the purchase credit statuses from invoice A to invoice B and change the reference to Invoice B
           'DO NOT update invoice A as then you update the actual invoice info and links within the header itself!
           Dim sSQL As String = ""

           Try
               sSQL = " UPDATE [PurchaseCredit] " & vbNewLine
               ' Leaves FinancialStatusID unchanged, unlike the rollback, which resets it.
               sSQL &= "   SET [PurchaseCredit].[InvoiceID] = " & lNewInvoiceID & vbNewLine
               sSQL &= " FROM ( " & vbNewLine
               sSQL &= "     SELECT " & vbNewLine
               sSQL &= "         [ID] " & vbNewLine
               sSQL &= "        ,[NumField1] " & vbNewLine 'This is the actual link back to the purchase credit
               sSQL &= "     FROM [FMS_InvoiceHeader] " & vbNewLine
               sSQL &= "     WHERE [ID] = " & lOldInvoiceID & vbNewLine
               sSQL &= " ) AS [Invoice] " & vbNewLine
               ' Same join as the purchase credit rollback, so both operations resolve the
               ' identical PurchaseCredit row for a given old invoice.
               sSQL &= " INNER JOIN [PurchaseCredit] ON [Invoice].NumField1 = [PurchaseCredit].[ID] " & vbNewLine

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL
       End Function

   End Class
