''' <summary>
''' Holds the fixed key strings for numbered document types and builds two T-SQL SELECT statements
''' that derive a next number from the current maximum in a table. GetSQL_GenerateNumber produces a
''' prefixed, zero-padded code, scanning only values made of that prefix plus an exact count of
''' digits. GetSQL_GetNextNumber returns the plain maximum plus one, with an optional
''' caller-supplied filter. Both methods only return SQL text for the caller to execute through its
''' own connection. On any exception, each returns an EXEC LogCriticalError statement instead and
''' reports the error through the connection's handler.
''' </summary>
Public Class clsAutoNumber

    ''' <summary>
    ''' Each constant is a fixed key string, and several differ from the constant's name, e.g.
    ''' CycleNumber is CYCLE_COUNT_NUMBER and ManualBASNo is MANUAL_BAS, so callers must use the
    ''' constant rather than rebuild the text from the name.
    ''' </summary>
    Public Const Accident As String = "ACCIDENT"
    Public Const AdjustmentNote As String = "ADJUSTMENT_NOTE"
    Public Const Asset As String = "ASSET"
    Public Const BankDeposit As String = "BANK_DEPOSIT"
    Public Const BankReconciliation As String = "BANK_RECONCILIATION"
    Public Const BankReconciliation_StatementNo As String = "BANK_RECONCILIATION_STATEMENTNO"
    Public Const BarcodeNumber As String = "BARCODE_NUMBER"
    Public Const BatchCard As String = "BATCH_CARD"
    Public Const BatchCardSub As String = "BATCH_CARD_SUB"
    Public Const BatchPickJob As String = "BATCH_PICK_JOB"
    Public Const CashReceipt As String = "CASH_RECEIPT"
    Public Const ChequeRun As String = "CHEQUE_RUN"
    Public Const CNPickupRequest As String = "CN_PICKUP_REQUEST"
    Public Const CommonNumber As String = "COMMON_NUMBER"
    Public Const CompanyFatigueRule As String = "COMPANY_FATIGUE_RULE"
    Public Const Consignment As String = "CONSIGNMENT"
    Public Const ConsignmentBooking As String = "CONSIGNMENT_BOOKING"
    Public Const ConsignmentCredit As String = "CONSIGNMENT_CREDIT"
    Public Const ConsignmentTemplate As String = "CONSIGNMENT_TEMPLATE"
    Public Const ConsolidatedConsignment As String = "CONSOLIDATED_CONSIGNMENT"
    Public Const CreditNotes As String = "CREDIT_NOTES"
    Public Const CreditorAdjustment As String = "CREDITOR_ADJUSTMENT"
    Public Const CreditorInvoice As String = "CREDITOR_INVOICE"
    Public Const CreditorInvoiceTemplate As String = "CREDITOR_INVOICE_TEMPLATE"
    Public Const CreditorJournal As String = "CREDITOR_JOURNAL"
    Public Const CreditorPayment As String = "CREDITOR_PAYMENT"
    Public Const CreditorPayment_Bulk As String = "CREDITOR_PAYMENT_BULK"
    Public Const CreditorServiceAdjustment As String = "CREDITOR_SERVICEADJUSTMENT"
    Public Const CreditorServiceInvoice As String = "CREDITOR_SERVICEINVOICE"
    Public Const CreditReconciliation As String = "CREDIT_RECONCILIATION"
    Public Const CRM_Notes As String = "CRM_NOTES"
    Public Const CRM_Prospect As String = "CRM_PROSPECT"
    Public Const CustomerOrder As String = "CUSTOMER_ORDER"
    Public Const CustomerOrderBulkSlip As String = "CUSTOMER_ORDER_BULK_SLIP"
    Public Const CycleNumber As String = "CYCLE_COUNT_NUMBER"
    Public Const Debtor As String = "DEBTOR"
    Public Const DebtorJournal As String = "DEBTOR_JOURNAL"
    Public Const DirectDebitRegister As String = "DIRECT_DEBIT_REGISTER"
    Public Const Documentation As String = "DOCUMENTATION"
    ''' <summary>
    ''' DriverPayment and DriverPaymt below hold different strings, DRIVER_PAYMENT and DRIVER_PAYMT,
    ''' so they are distinct keys and cannot stand in for each other.
    ''' </summary>
    Public Const DriverPayment As String = "DRIVER_PAYMENT"
    Public Const DriverPaymt As String = "DRIVER_PAYMT"
    Public Const EmailLogHeader As String = "EMAIL_LOG_HEADER"
    Public Const ExportInvBatchNo As String = "EXPORT_INVBATCHNO"
    Public Const FatigueRule As String = "FATIGUE_RULE"
    Public Const WELNEVIKRegister As String = "WELNEVIK_REGISTER"
    Public Const Fleet As String = "FLEET"
    Public Const FuelTransaction As String = "FUEL_TRANSACTION"
    Public Const IMSCustomerOrder As String = "IMS_CUSTOMER_ORDER"
    Public Const IMSRMStockOrder As String = "IMS_RM_STOCK_ORDER"
    Public Const IMSSalesCredit As String = "IMS_SALES_CREDIT"
    Public Const IMSServiceCharge As String = "IMS_SERVICE_CHARGE"
    Public Const IMSStockOrder As String = "IMS_STOCK_ORDER"
    Public Const Incidental As String = "INCIDENTAL"
    Public Const Invoice As String = "INVOICE"
    Public Const InvoiceFinance As String = "INVOICE_FINANCE"
    Public Const InvoiceRun As String = "INVOICE_RUN"
    Public Const Journal As String = "JOURNAL"
    Public Const JournalPosting_BatchNo As String = "JOURNAL_POSTING_BATCHNO"
    Public Const Manifest As String = "MANIFEST"
    Public Const ManifestTemplate As String = "MANIFEST_TEMPLATE"
    Public Const ManualBASNo As String = "MANUAL_BAS"
    Public Const ManualQuote As String = "MANUAL_QUOTE"
    Public Const ManualTaxNo As String = "MANUAL_TAX"
    Public Const MasterBatch As String = "MASTER_BATCH"
    Public Const MFGCostUpdate As String = "MFG_COST_UPDATE"
    Public Const MFGJob As String = "MFG_JOB"
    Public Const MFGJobSub As String = "MFG_JOB_SUB"
    Public Const MFGPickJob As String = "MFG_PICK_JOB"
    Public Const MFGRunNumber As String = "MFG_RUN_NUMBER"
    Public Const PalletLoad As String = "PALLET_LOAD"
    Public Const PreBankReconciliation As String = "PRE_BANK_RECONCILIATION"
    Public Const PreCashReceipt As String = "PRE_CASH_RECEIPT"
    Public Const PreCreditorPayment As String = "PRE_CREDITOR_PAYMENT"
    Public Const PreCreditorPayment_Bulk As String = "PRE_CREDITOR_PAYMENT_BULK"
    Public Const PreCreditReconciliation As String = "PRE_CREDIT_RECONCILIATION"
    Public Const PreInvoiceFinance As String = "PRE_INVOICE_FINANCE"
    Public Const PreJournal As String = "PRE_JOURNAL"
    Public Const PreMFGcostUpdate As String = "PRE_MFGCOST_UPDATE"
    Public Const Product As String = "PRODUCT"
    Public Const ProductStyle As String = "PRODUCT_STYLE"
    Public Const PromptPayment As String = "PROMPT_PAYMENT"
    Public Const PurchaseCredit As String = "PURCHASE_CREDIT"
    Public Const PurchaseOrder As String = "PURCHASE_ORDER"
    Public Const PurchaseOrderCostUpdate As String = "PURCHASE_ORDER_COST_UPDATE"
    Public Const PurchaseOrderDirect As String = "PURCHASE_ORDER_DIRECT"
    Public Const PurchaseRequest As String = "PURCHASE_REQUEST"
    Public Const PurchaseRequestToOrder As String = "PURCHASEREQUESTTOORDER"
    Public Const Quote_CN As String = "QUOTE_CN"
    Public Const RMS_Record As String = "RMS_RECORD"
    Public Const Runsheet As String = "RUNSHEET"
    Public Const SalesCreditNote As String = "SALES_CREDIT_NOTE"
    Public Const SalesOrder As String = "SALES_ORDER"
    Public Const SalesOrderBulkSlip As String = "SALES_ORDER_BULK_SLIP"
    Public Const SalesOrderQuote As String = "SALES_ORDER_QUOTE"
    Public Const SalesOrderTemplate As String = "SALES_ORDER_TEMPLATE"
    Public Const ServiceCharge As String = "SERVICE_CHARGE"
    Public Const ServiceCredit As String = "SERVICE_CREDIT"
    Public Const ServiceCreditNote As String = "SERVICE_CREDITNOTE"
    Public Const ServiceInvoice As String = "SERVICE_INVOICE"
    Public Const ServiceJob As String = "SERVICE_JOB"
    Public Const StandingJournal As String = "STANDINGJOURNAL"
    Public Const StockAdjustment As String = "STOCK_ADJUSTMENT"
    Public Const StockDespatch As String = "STOCK_DESPATCH"
    Public Const StockMovement As String = "STOCK_MOVEMENT"
    Public Const StockOrder As String = "STOCK_ORDER"
    Public Const StockPutaway As String = "STOCK_PUTAWAY"
    Public Const StockReceipt As String = "STOCK_RECEIPT"
    Public Const StockRegrade As String = "STOCK_REGRADE"
    Public Const StockReOrder As String = "STOCK_REORDER"
    Public Const StockReturn As String = "STOCK_RETURN"
    Public Const Stocktake As String = "STOCKTAKE"
    Public Const StorageCharge As String = "STORAGE_CHARGE"
    Public Const SubAsset As String = "SUBASSET"
    Public Const SubcontractorPayment As String = "SUBCONTRACTOR_PAYMENT"
    Public Const Support_Notes As String = "SUPPORT_NOTES"
    Public Const TripPlan As String = "TRIP_PLAN"
    Public Const TyreRepairs As String = "TYREREPAIRS"
    Public Const VINNumber As String = "VIN_NUMBER"
    Public Const Voucher As String = "VOUCHER"
    Public Const WithholdingTaxForm As String = "WITHHOLDINGTAXFORM"
    Public Const WMS_ConsolCharge As String = "WMS_CONSOL_CHARGE"

    '
    '***************************************************************************************************************
    '
    '   SQL Statement for generating numbers for the AutoNumber Table
    '
    '***************************************************************************************************************
    '
    Public Shared Function GetSQL_GenerateNumber(ByVal lStartingNo As Long,
                                                 ByVal sTableName As String,
                                                 ByVal sFieldName As String,
                                                 ByVal typConnection As clsConnectionVars,
                                                 Optional iNumberLength As Integer = 8,
                                                 Optional sPrefix As String = "") As String
        ' The Catch block replaces this wholesale on any exception, so a partly built statement is
        ' never returned.
        Dim sSQL As String = ""

        Try
            '
            ' SQL statement format reflex ticket - 66602
            ' Sample
            '   000001 
            '
            Dim sLength As String = ""
            ' The loop makes sLength iNumberLength zeros for padding and sFormat the prefix
            ' followed by one [0-9] class per digit. For example, prefix INV with length 6 gives
            ' 000000 and INV[0-9][0-9][0-9][0-9][0-9][0-9].
            Dim sFormat As String = ""

            sFormat = sPrefix
            ' With iNumberLength 0 the loop does not run, sLength stays empty and RIGHT(...,0)
            ' yields no digits, so the result is the prefix alone.
            For i As Integer = 1 To iNumberLength
                sLength &= "0"
                sFormat &= "[0-9]"
            Next


            ' The outer SELECT returns the prefix followed by the incremented number, left-padded
            ' with zeros and cut back to sLength characters by RIGHT. The new code comes back as a
            ' single unnamed column.
            sSQL = " SELECT " & vbNewLine
            sSQL &= "   " & typConnection.dbcConnector.Str2SQL(sPrefix) & vbNewLine
            sSQL &= "   + RIGHT ( " & typConnection.dbcConnector.Str2SQL(sLength)
            sSQL &= "   + CAST (" & vbNewLine
            sSQL &= "         CAST (" & vbNewLine
            ' When nothing matches the LIKE filter, MAX returns NULL and the substring of NULL
            ' stays NULL, so the next number becomes lStartingNo. For example, starting number 1
            ' with prefix INV and length 6 yields INV000001.
            sSQL &= "             CASE WHEN [MaxNo] IS NULL THEN " & vbNewLine
            sSQL &= "                 " & lStartingNo - 1 & vbNewLine
            sSQL &= "             ELSE " & vbNewLine
            sSQL &= "                 [MaxNo] " & vbNewLine
            sSQL &= "             END " & vbNewLine
            sSQL &= "         AS BIGINT"
            sSQL &= "         ) + 1 " & vbNewLine
            ' VARCHAR allows one character more than the padded width, so a number that has gained
            ' a digit still converts; RIGHT then keeps only the last sLength characters, so 999999
            ' plus one comes out as 000000.
            sSQL &= "     AS VARCHAR(" & sLength.Length + 1 & ") "
            ' Worked case: a maximum of INV000123 gives substring 000123, BIGINT 123, plus one
            ' 124, padded 000000124, right six 000124, and final result INV000124.
            sSQL &= "   ) , " & sLength.Length & " )" & vbNewLine

            sSQL &= " FROM " & vbNewLine

            sSQL &= "   ( " & vbNewLine
            ' Strips the prefix by taking sLength characters starting just after it, e.g. from
            ' position 4 for INV. This relies on the LIKE filter guaranteeing that exactly that
            ' many digits follow.
            sSQL &= "       SELECT SUBSTRING([MaxNo]," & sPrefix.Length + 1 & "," & sLength.Length & ") AS [MaxNo] " & vbNewLine
            sSQL &= "     FROM "
            sSQL &= "     ( " & vbNewLine

            ' MAX compares the stored strings here, which gives the numeric maximum only because
            ' every matched value has the same prefix and the same count of digits.
            sSQL &= "         SELECT MAX([" & sFieldName & "]) AS [MaxNo] " & vbNewLine
            sSQL &= "         FROM   [" & sTableName & "] " & vbNewLine

            ' Only values that are exactly the prefix followed by iNumberLength digits take part,
            ' so codes of another length or prefix in the same column never affect the result.
            sSQL &= "         WHERE  [" & sFieldName & "] LIKE " & typConnection.dbcConnector.Str2SQL(sFormat)
            sSQL &= "     ) [TempTable]" & vbNewLine
            sSQL &= "  ) AS MainTable " & vbNewLine

        Catch ex As Exception
            ' On failure the caller receives an EXEC LogCriticalError call naming this method
            ' instead of a number query, and the exception is also passed to the connection's
            ' error handler.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    '
    '***************************************************************************************************************
    '
    '   SQL Statement for getting the next number on a specific table where maybe the number is not unique.
    '
    '***************************************************************************************************************
    '
    Public Shared Function GetSQL_GetNextNumber(ByVal sTableName As String,
                                                ByVal sFieldName As String,
                                                ByVal typConnection As clsConnectionVars,
                                                Optional ByVal sWhere_Condition As String = "") As String
        Dim sSQL As String = ""

        Try
            '
            ' SQL statement return max number
            '
            sSQL = " SELECT " & vbNewLine
            ' Yields the maximum plus one as NextNumber, or 1 when the table or filtered set is
            ' empty, e.g. a maximum of 41 gives 42. No padding or prefix is applied, and the CAST
            ' to BIGINT needs the maximum to convert to a whole number.
            sSQL &= "   CAST (" & vbNewLine
            sSQL &= "         CASE WHEN [MaxNo] IS NULL THEN " & vbNewLine
            sSQL &= "           0 " & vbNewLine
            sSQL &= "         ELSE " & vbNewLine
            sSQL &= "           [MaxNo] " & vbNewLine
            sSQL &= "         END " & vbNewLine
            sSQL &= "   AS BIGINT "
            sSQL &= "   ) + 1 " & vbNewLine
            sSQL &= "   AS [NextNumber] "
            sSQL &= " FROM " & vbNewLine
            sSQL &= "     ( " & vbNewLine
            ' MAX follows the column's own type ordering, so on a text column it compares strings
            ' and 9 ranks above 10.
            sSQL &= "         SELECT MAX([" & sFieldName & "]) AS [MaxNo] " & vbNewLine
            sSQL &= "         FROM   [" & sTableName & "] " & vbNewLine
            ' The condition is appended verbatim after the FROM table name, so the caller must
            ' include the WHERE keyword itself. The empty default leaves the whole table in scope.
            sSQL &= "     " & sWhere_Condition
            sSQL &= "     ) [TempTable]" & vbNewLine

        Catch ex As Exception
            ' Same fallback as GetSQL_GenerateNumber: an EXEC LogCriticalError statement is
            ' returned, and the error goes to the connection's handler.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


End Class
