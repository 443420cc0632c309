''' <summary>Numbering on a fresh database made from db/schema.sql: each AUTO_NUMBER code src/ draws has its shipped row.</summary>
Public Class NumberingTests

    ''' <summary>The number GenerateNumber gives for a code, drawn as its callers draw it, in one SELECT.</summary>
    Private Shared Function Draw(ByVal typConnection As clsConnectionVars, ByVal sCode As String) As String
        ' A production run's number is drawn in advance (clsMFG_ProductionSchedule.GetSchedule_RunNumber), from NumField2 + 1.
        If sCode = "MFG_RUN_NUMBER" Then Return clsCommonFunctions.GenerateNumber_InAdvance(sCode, typConnection)
        ' Every code except MFG_RUN_NUMBER reaches this line. GenerateNumber's result is text that
        ' is wrapped in parentheses and run as a one-column SELECT, so it must be a single SQL
        ' scalar expression. The database works out the number, and the first column of the first
        ' row comes back as a string. Nothing is written here, so drawing twice without an insert
        ' between should give the same number. If the query returns no row, Rows(0) throws and the
        ' test fails.
        Return typConnection.dbcConnector.GetDataSet("SELECT (" & clsCommonFunctions.GenerateNumber(sCode, typConnection) & ") AS [AutoNum]").Tables(0).Rows(0)(0).ToString()
    End Function

    ''' <summary>
    ''' xUnit runs the test once for each InlineData row. Each row gives the code, the table and
    ''' column its document is saved in, and the first and second numbers expected. Several codes
    ''' share one table and column but keep their own prefix, for example INVOICE, CREDIT_NOTES and
    ''' MANUAL_QUOTE in FMS_InvoiceHeader.InvoiceNo. Different codes may also expect the same text,
    ''' such as CC0001. For ASSET the trace is: draw AS0001, insert AS0001 into AMS_Asset.AssetNo,
    ''' then draw AS0002.
    ''' </summary>
    <Theory>
    <InlineData("ASSET", "AMS_Asset", "AssetNo", "AS0001", "AS0002")>
    <InlineData("BANK_DEPOSIT", "FMS_BankDeposit", "DepositNo", "DEP0001", "DEP0002")>
    <InlineData("BANK_RECONCILIATION", "FMS_BankReconciliation", "ReconciliationNo", "BR0001", "BR0002")>
    <InlineData("BANK_RECONCILIATION_STATEMENTNO", "FMS_BankReconciliation", "StatementNo", "ST0001", "ST0002")>
    <InlineData("PRE_BANK_RECONCILIATION", "FMS_BankReconciliation", "FolioNo", "BRF0001", "BRF0002")>
    <InlineData("BARCODE_NUMBER", "BarcodeNumber", "Barcode", "BC0001", "BC0002")>
    <InlineData("BATCH_CARD", "FML_BatchCard", "BatchNumber", "B0001", "B0002")>
    <InlineData("BATCH_CARD_SUB", "FML_BatchCard", "BatchNumber", "SB0001", "SB0002")>
    <InlineData("BATCH_PICK_JOB", "FML_BatchPickJob", "PickNumber", "P0001", "P0002")>
    <InlineData("CASH_RECEIPT", "FMS_CashReceiptsHeader", "ReceiptNo", "R0001", "R0002")>
    <InlineData("PRE_CASH_RECEIPT", "FMS_CashReceiptsHeader", "FolioNo", "PR0001", "PR0002")>
    <InlineData("CN_PICKUP_REQUEST", "TMS_CNPickupRequest", "Consignment_Number", "PR0001", "PR0002")>
    <InlineData("COMMON_NUMBER", "CommonNumber", "DocNumber", "J0001", "J0002")>
    <InlineData("COMPANY_FATIGUE_RULE", "TMS_CompanyFatigueRule", "RuleNo", "C0001", "C0002")>
    <InlineData("CONSIGNMENT", "TMS_Consignment", "Consignment_Number", "CN000001", "CN000002")>
    <InlineData("CONSIGNMENT_BOOKING", "TMS_Consignment", "Consignment_Number", "BK000001", "BK000002")>
    <InlineData("CONSOLIDATED_CONSIGNMENT", "TMS_Consignment", "Consignment_Number", "CC0001", "CC0002")>
    <InlineData("CONSIGNMENT_CREDIT", "TMS_CNCredit", "ConsignCreditNo", "CC0001", "CC0002")>
    <InlineData("CONSIGNMENT_TEMPLATE", "TMS_ConsignmentTemplate", "Consignment_Number", "T0001", "T0002")>
    <InlineData("INVOICE", "FMS_InvoiceHeader", "InvoiceNo", "INV0001", "INV0002")>
    <InlineData("CREDIT_NOTES", "FMS_InvoiceHeader", "InvoiceNo", "CRN0001", "CRN0002")>
    <InlineData("SERVICE_INVOICE", "FMS_InvoiceHeader", "InvoiceNo", "SI0001", "SI0002")>
    <InlineData("SERVICE_CREDITNOTE", "FMS_InvoiceHeader", "InvoiceNo", "SCN0001", "SCN0002")>
    <InlineData("MANUAL_QUOTE", "FMS_InvoiceHeader", "InvoiceNo", "QU0001", "QU0002")>
    <InlineData("CREDITOR_INVOICE", "FMS_CreditorInvoice", "InvoiceNo", "CI0001", "CI0002")>
    <InlineData("CREDITOR_ADJUSTMENT", "FMS_CreditorInvoice", "InvoiceNo", "CA0001", "CA0002")>
    <InlineData("CREDITOR_SERVICEINVOICE", "FMS_CreditorInvoice", "InvoiceNo", "CS0001", "CS0002")>
    <InlineData("CREDITOR_SERVICEADJUSTMENT", "FMS_CreditorInvoice", "InvoiceNo", "CSA0001", "CSA0002")>
    <InlineData("CREDITOR_INVOICE_TEMPLATE", "FMS_CreditorInvoice", "InvoiceNo", "CIT0001", "CIT0002")>
    <InlineData("CREDITOR_JOURNAL", "FMS_CreditorJournal", "JournalNo", "CJ0001", "CJ0002")>
    <InlineData("CREDITOR_PAYMENT", "FMS_CreditorPaymentsHeader", "PaymentNo", "CP0001", "CP0002")>
    <InlineData("PRE_CREDITOR_PAYMENT", "FMS_CreditorPaymentsHeader", "FolioNo", "F0001", "F0002")>
    <InlineData("CREDITOR_PAYMENT_BULK", "FMS_CreditorPayment_Bulk", "PaymentNo", "BP0001", "BP0002")>
    <InlineData("PRE_CREDITOR_PAYMENT_BULK", "FMS_CreditorPayment_Bulk", "FolioNo", "BF0001", "BF0002")>
    <InlineData("CRM_NOTES", "CRM_Notes", "TxnNo", "CN0001", "CN0002")>
    <InlineData("CRM_PROSPECT", "Prospect", "ProspectNo", "PS0001", "PS0002")>
    <InlineData("CUSTOMER_ORDER", "CustomerOrder", "OrderNo", "CO000001", "CO000002")>
    <InlineData("IMS_CUSTOMER_ORDER", "CustomerOrder", "OrderNo", "IO000001", "IO000002")>
    <InlineData("CUSTOMER_ORDER_BULK_SLIP", "CustomerOrderBulkSlip", "SlipNumber", "CB0001", "CB0002")>
    <InlineData("CYCLE_COUNT_NUMBER", "WMS_CycleCountHeader", "CountNumber", "CC0001", "CC0002")>
    <InlineData("DEBTOR", "Debtor", "DebtorNo", "DR0001", "DR0002")>
    <InlineData("DEBTOR_JOURNAL", "FMS_DebtorJournal", "JournalNo", "DJ0001", "DJ0002")>
    <InlineData("DOCUMENTATION", "Documentation", "DocumentationNo", "DOC0001", "DOC0002")>
    <InlineData("DRIVER_PAYMENT", "TMS_DriverPayment", "PaymentNo", "P0001", "P0002")>
    <InlineData("DRIVER_PAYMT", "TMS_DriverPaymtHeader", "PaymentNo", "DP0001", "DP0002")>
    <InlineData("EMAIL_LOG_HEADER", "EmailLogHeader", "RunningNo", "EL0001", "EL0002")>
    <InlineData("EXPORT_INVBATCHNO", "FMS_CreditorInvoiceExportHeader", "Export_Number", "EX0001", "EX0002")>
    <InlineData("FATIGUE_RULE", "TMS_FatigueRule", "RuleNo", "R0001", "R0002")>
    <InlineData("FLEET", "Fleet", "FleetNo", "T0001", "T0002")>
    <InlineData("FUEL_TRANSACTION", "TMS_FuelTransaction", "TransNumber", "F0001", "F0002")>
    <InlineData("INVOICE_FINANCE", "FMS_InvoiceFinance", "Number", "IF0001", "IF0002")>
    <InlineData("PRE_INVOICE_FINANCE", "FMS_InvoiceFinance", "FolioNo", "IFF0001", "IFF0002")>
    <InlineData("JOURNAL", "FMS_JournalHeader", "JournalNo", "J0001", "J0002")>
    <InlineData("PRE_JOURNAL", "FMS_JournalHeader", "FolioNo", "F0001", "F0002")>
    <InlineData("JOURNAL_POSTING_BATCHNO", "FMS_JournalHeader", "BatchNo", "B0001", "B0002")>
    <InlineData("MANIFEST", "TMS_Manifest", "ManifestNumber", "00001", "00002")>
    <InlineData("MANIFEST_TEMPLATE", "TMS_ManifestTemplate", "ManifestNumber", "00001", "00002")>
    <InlineData("MANUAL_BAS", "FMS_BAS_ManualEntry", "BASNo", "MB0001", "MB0002")>
    <InlineData("MANUAL_TAX", "ThaiTax_ManualEntry", "ManualTaxNo", "MT0001", "MT0002")>
    <InlineData("MASTER_BATCH", "FML_MasterBatch", "BatchNumber", "M0001", "M0002")>
    <InlineData("MFG_COST_UPDATE", "MFG_CostUpdate", "UpdateNo", "U0001", "U0002")>
    <InlineData("PRE_MFGCOST_UPDATE", "MFG_CostUpdate", "FolioNo", "F0001", "F0002")>
    <InlineData("MFG_JOB_SUB", "MFG_Job", "JobNumber", "JS0001", "JS0002")>
    <InlineData("MFG_PICK_JOB", "MFG_PickJob", "PickNumber", "P0001", "P0002")>
    <InlineData("MFG_RUN_NUMBER", "MFG_ProductionSchedule", "RunNumber", "R0001", "R0002")>
    <InlineData("VIN_NUMBER", "MFG_ProductionSchedule", "VIN", "VIN0001", "VIN0002")>
    <InlineData("PALLET_LOAD", "WMS_PalletLoad", "LoadNo", "PL00001", "PL00002")>
    <InlineData("PRODUCT", "Product", "Code", "P0001", "P0002")>
    <InlineData("PRODUCT_STYLE", "ProductStyle", "Code", "P0001", "P0002")>
    <InlineData("PROMPT_PAYMENT", "FMS_PromptPayment", "PaymentNo", "PP0001", "PP0002")>
    <InlineData("PURCHASE_ORDER", "PurchaseOrder", "OrderNo", "PO0001", "PO0002")>
    <InlineData("PURCHASE_ORDER_DIRECT", "PurchaseOrder", "OrderNo", "PD0001", "PD0002")>
    <InlineData("PURCHASE_REQUEST", "PurchaseRequest", "RequestNo", "PR0001", "PR0002")>
    <InlineData("PURCHASEREQUESTTOORDER", "PurchaseRequestToOrder", "RequestToOrderNo", "RO0001", "RO0002")>
    <InlineData("RMS_RECORD", "RMS_Records", "RecordNo", "RR0001", "RR0002")>
    <InlineData("SALES_ORDER", "SalesOrder", "OrderNo", "SO0001", "SO0002")>
    <InlineData("SALES_CREDIT_NOTE", "SalesOrder", "OrderNo", "SC0001", "SC0002")>
    <InlineData("SALES_ORDER_BULK_SLIP", "SalesOrderBulkSlip", "SlipNumber", "BS0001", "BS0002")>
    <InlineData("SALES_ORDER_QUOTE", "SalesOrder_Quote", "OrderNo", "SQ0001", "SQ0002")>
    <InlineData("SALES_ORDER_TEMPLATE", "SalesOrder_Template", "OrderNo", "ST0001", "ST0002")>
    <InlineData("SERVICE_CHARGE", "WMS_ServiceCharge", "ServiceChargeNo", "SC0001", "SC0002")>
    <InlineData("IMS_SERVICE_CHARGE", "WMS_ServiceCharge", "ServiceChargeNo", "ISC0001", "ISC0002")>
    <InlineData("STOCKTAKE", "Stocktake", "SnapshotNo", "ST0001", "ST0002")>
    <InlineData("STOCK_ADJUSTMENT", "WMS_StockAdjustment", "AdjustmentNo", "SA00001", "SA00002")>
    <InlineData("STOCK_MOVEMENT", "StockMovement", "StockMovementNo", "SM00001", "SM00002")>
    <InlineData("STOCK_ORDER", "StockOrder", "OrderNo", "SO0001", "SO0002")>
    <InlineData("STOCK_RETURN", "StockOrder", "OrderNo", "SR0001", "SR0002")>
    <InlineData("STOCK_PUTAWAY", "WMS_PutAway", "PutAwayNo", "PA0001", "PA0002")>
    <InlineData("STOCK_REGRADE", "StockRegrade", "RegradeNo", "RG0001", "RG0002")>
    <InlineData("STOCK_REORDER", "StockReOrder", "StockReOrderNo", "RO0001", "RO0002")>
    <InlineData("STORAGE_CHARGE", "WMS_StorageCharge", "StorageChargeNo", "STC0001", "STC0002")>
    <InlineData("SUBASSET", "AMS_SubAsset", "SubAssetNo", "S0001", "S0002")>
    <InlineData("SUBCONTRACTOR_PAYMENT", "SubcontractorPaymentHeader", "PaymentNo", "SP0001", "SP0002")>
    <InlineData("SUPPORT_NOTES", "Support_Notes", "TxnNo", "SN00001", "SN00002")>
    <InlineData("TRIP_PLAN", "TMS_TripPlan", "TripPlanNo", "TP0001", "TP0002")>
    <InlineData("TYREREPAIRS", "TMS_TyreRepairs", "RepairNo", "TR0001", "TR0002")>
    <InlineData("VOUCHER", "Vouchers", "VoucherNo", "V0001", "V0002")>
    <InlineData("WELNEVIK_REGISTER", "WELNEVIKRegisterHeader", "RegisterNo", "W0001", "W0002")>
    <InlineData("WITHHOLDINGTAXFORM", "FMS_WithholdingTaxForm", "WTFormNumber", "WT0001", "WT0002")>
    <InlineData("WMS_CONSOL_CHARGE", "WMS_ConsolCharge", "ChargeNo", "CH0001", "CH0002")>
    Public Sub AFreshDatabaseNumbersEveryDocument(ByVal sCode As String, ByVal sTable As String, ByVal sColumn As String, ByVal sFirst As String, ByVal sNext As String)
        ' Each row makes its own connection. The connection's dbcConnector runs the draws and the
        ' insert, and its chlHandler collects any messages checked at the end. The expected first
        ' numbers assume every row starts from the schema's shipped numbering state.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' This first draw comes before anything is stored, so it checks the starting number for
        ' the code, including its prefix and zero-padded width. For example, PALLET_LOAD must give
        ' PL00001 and MANIFEST must give 00001, a number with no prefix. The number drawn here is
        ' the one inserted next, so a wrong first number also puts a wrong row into the table.
        Assert.Equal(sFirst, Draw(typConnection, sCode))
        ' The number is kept in the table and column of the document's INSERT; the next one follows it.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [" & sTable & "] ([" & sColumn & "]) VALUES (@No)", New Hashtable From {{"@No", sFirst}}))
        ' This second draw runs after the first number is stored in the document's own table and
        ' column, and it must be exactly one higher at the same width. For example, SA00001 must
        ' be followed by SA00002, not SA2 or SA000002. A pass shows that the code's numbering
        ' moves on after a document is saved. It does not tell apart a number worked out from the
        ' stored rows and one that the first draw already advanced.
        Assert.Equal(sNext, Draw(typConnection, sCode))
        ' Matching numbers are not enough. Any message recorded by the connection's handler during
        ' the draws or the insert fails the row, because the history must come back empty. This
        ' catches a code whose number comes out right while an error is logged on the way, such as
        ' an SQL error reported through the handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
