''' <summary>
''' Holds the fixed keys for the configurable parameter lists. Each value is the key a list is
''' stored under in the database, so the value is what must match the data; the member name is only
''' how code refers to it. Const fields are compiled into every assembly that reads them. A changed
''' value reaches a caller only once that caller is rebuilt, and rows already stored under the old
''' value are then no longer found. Values must stay distinct, because two names with one value
''' would read and write the same list. Members are ordered by name apart from the LANTAVIA block
''' and the last three; order has no effect, since callers bind by name.
''' </summary>
Public Class clsParamName
    ''' <summary>
    ''' ABA keys do not all start with ABA_. This one and ABASetting lead with it, but
    ''' Bank_ABA_File_Format further down carries ABA in the middle, so a prefix match on ABA_ finds
    ''' two of the three. LODGEREF is also written as one word, so a search for LODGE_REF finds
    ''' nothing.
    ''' </summary>
    Public Const ABALodgeRefSequence As String = "ABA_LODGEREF_SEQUENCE"
    Public Const ABASetting As String = "ABA_SETTING"
    Public Const AccidentsFileStatus As String = "ACCIDENTS_FILE_STATUS"
    Public Const AccountClassification As String = "ACCOUNT_CLASSIFICATION"
    ''' <summary>
    ''' Several keys run their words together with no underscore, such as ADHOCREPORT here,
    ''' ADJUSTMENTTYPE, DATABASEGROUP, DAYOFWEEK, IMPORTMAPPINGTYPE, TRUEFALSE, VOUCHERTYPE and
    ''' YESNO. A key built from the member name by adding underscores between words would not match
    ''' any of them.
    ''' </summary>
    Public Const AdhocReport As String = "ADHOCREPORT"
    ''' <summary>
    ''' The member name has two words, but the stored key joins them as ADJUSTMENTTYPE, not
    ''' ADJUSTMENT_TYPE.
    ''' </summary>
    Public Const AdjustmentType As String = "ADJUSTMENTTYPE"
    Public Const Alignment As String = "ALIGNMENT"
    ''' <summary>
    ''' Each alternate format group is a pair of keys, one ending _FORMAT_LINK and one ending
    ''' _FORMATS. The two are separate lists. The same pairing is repeated below for statements,
    ''' purchase credits, sales order invoices and sales order pick slips, and each pair must be
    ''' read under its own two keys.
    ''' </summary>
    Public Const AltCustomerOrderFormatLink As String = "ALT_CUSTOMERORDER_FORMAT_LINK"
    Public Const AltCustomerOrderFormats As String = "ALT_CUSTOMERORDER_FORMATS"
    ''' <summary>
    ''' The stored key leaves out DEBTOR, so a search for DEBTOR in the data does not find this list
    ''' or the one below.
    ''' </summary>
    Public Const AltDebtorStatementFormatLink As String = "ALT_STATEMENT_FORMAT_LINK"
    Public Const AltDebtorStatementFormats As String = "ALT_STATEMENT_FORMATS"
    ''' <summary>
    ''' The stored key is spelled differently from this member name, so a text search for the name
    ''' will not find the data rows.
    ''' </summary>
    Public Const AltenatePalletLabelFormat As String = "ALTERNATE_PALLET_LABEL_FORMAT"
    ''' <summary>
    ''' This key spells out ALTERNATE, while most alternate format keys above use ALT_. A prefix
    ''' match on ALT_ therefore misses this list and the pallet label list above.
    ''' </summary>
    Public Const AlternateExportDetails As String = "ALTERNATE_EXPORT_DETAILS"
    ''' <summary>
    ''' Purchase credit keys are stored under the ALT_PC_ prefix, not under PURCHASE.
    ''' </summary>
    Public Const AltPurchaseCredInvFormatLink As String = "ALT_PC_INVOICE_FORMAT_LINK"
    Public Const AltPurchaseCredInvFormats As String = "ALT_PC_INVOICE_FORMATS"
    ''' <summary>
    ''' Sales order keys in this group are stored under the ALT_SO_ prefix.
    ''' </summary>
    Public Const AltSalesOrdInvFormatLink As String = "ALT_SO_INVOICE_FORMAT_LINK"
    Public Const AltSalesOrdInvFormats As String = "ALT_SO_INVOICE_FORMATS"
    Public Const AltSalesOrdPickFormatLink As String = "ALT_SO_PICKSLIP_FORMAT_LINK"
    Public Const AltSalesOrdPickFormats As String = "ALT_SO_PICKSLIP_FORMATS"
    Public Const APIKeys As String = "API_KEYS"
    Public Const APIType As String = "API_TYPE"
    Public Const ApportionMethod As String = "APPORTION_METHOD"
    Public Const ArrowDirection As String = "ARROW_DIRECTION"
    ''' <summary>
    ''' The Asset_ members map one for one onto ASSET_ keys. The underscore in each member name only
    ''' groups them in code. The depreciation key shortens its word to DEPREC, so a search for
    ''' DEPRECIATION in the data misses it.
    ''' </summary>
    Public Const Asset_Category As String = "ASSET_CATEGORY"
    Public Const Asset_Department As String = "ASSET_DEPARTMENT"
    Public Const Asset_DepreciationMethod As String = "ASSET_DEPREC_METHOD"
    Public Const Asset_Location As String = "ASSET_LOCATION"
    Public Const Asset_TransactionType As String = "ASSET_TRANSACTION_TYPE"
    Public Const Audit_Source As String = "AUDIT_SOURCE"
    ''' <summary>
    ''' Print format keys end in several forms in this class: _PRINT_FORMAT here, _PRINTING_FORMAT,
    ''' _PRINTINGFORMAT and _PRINTFORMAT. Write a new value exactly as the rows hold it rather than
    ''' by the pattern of a neighbour. For example, BankRecPrintingFormat ends _PRINTING_FORMAT, and
    ''' GLBalAccPrintingFormat ends _PRINTINGFORMAT.
    ''' </summary>
    Public Const AutoChequePrintFormat As String = "AUTO_CHEQUE_PRINT_FORMAT"
    Public Const AutoDistributionConfig As String = "AUTO_DISTRIBUTION_CONFIG"
    Public Const AutoNumber As String = "AUTO_NUMBER"
    ''' <summary>
    ''' The stored key carries an FMS_ prefix that the member name lacks.
    ''' </summary>
    Public Const Bank As String = "FMS_BANK"
    ''' <summary>
    ''' The member name keeps the value's underscores and its word order, BANK then ABA then
    ''' FILE_FORMAT. The stored key starts with BANK_, so it sits among the bank lists in a sorted
    ''' view of the data, not among the ABA ones.
    ''' </summary>
    Public Const Bank_ABA_File_Format As String = "BANK_ABA_FILE_FORMAT"
    Public Const BankDepositPrintFormat As String = "BANK_DEPOSIT_PRINT_FORMAT"
    Public Const BankReconciliationStatus As String = "BANK_RECONCILIATION_STATUS"
    Public Const BankRecPrintingFormat As String = "BANK_REC_PRINTING_FORMAT"
    ''' <summary>
    ''' The value joins CHARACTERSET into one word, although the member name reads as two.
    ''' </summary>
    Public Const BarcodeCharacterSet As String = "BARCODE_CHARACTERSET"
    Public Const BarcodeOrientation As String = "BARCODE_ORIENTATION"
    Public Const BarcodeScanAction As String = "BARCODE_SCAN_ACTION"
    Public Const BarcodeSetting As String = "BARCODE_SETTING"
    ''' <summary>
    ''' This member is cased BarCode while its neighbours use Barcode. Visual Basic identifiers are
    ''' not case-sensitive, so callers may write either form. A new member named BarcodeSymbology
    ''' would clash with this one. The stored key uses the same BARCODE_ prefix as the rest of the
    ''' group.
    ''' </summary>
    Public Const BarCodeSymbology As String = "BARCODE_SYMBOLOGY"
    Public Const BarcodeType As String = "BARCODE_TYPE"
    ''' <summary>
    ''' These four keys start with BAS_. PayrollBAS further down stores BAS at the end of its key,
    ''' so a prefix match on BAS_ does not return it.
    ''' </summary>
    Public Const BASCategory As String = "BAS_CATEGORY"
    Public Const BASDefaultTax As String = "BAS_DEFAULT_TAX"
    Public Const BASDocumentType As String = "BAS_DOCUMENT_TYPE"
    Public Const BASPeriodStatus As String = "BAS_PERIOD_STATUS"
    Public Const BatchCardCompletionFormat As String = "BATCH_CARD_COMPLETION_FORMAT"
    ''' <summary>
    ''' The member name stops at Print, but the stored key ends in PRINT_FORMAT like the other batch
    ''' card print keys.
    ''' </summary>
    Public Const BatchCardPackagePrint As String = "BATCH_CARD_PACKAGE_PRINT_FORMAT"
    Public Const BatchCardPrintFormat As String = "BATCH_CARD_PRINT_FORMAT"
    Public Const BatchCardStatus As String = "BATCH_CARD_STATUS"
    Public Const BatchPickJobPrintingFormat As String = "BATCH_PICK_JOB_PRINTING_FORMAT"
    Public Const BatchPickJobStatus As String = "BATCH_PICK_JOB_STATUS"
    ''' <summary>
    ''' The stored key ends at ACCESS with no RATING part.
    ''' </summary>
    Public Const BinAccessRating As String = "BIN_ACCESS"
    Public Const BOMPrintingFormat As String = "BOM_PRINTING_FORMAT"
    Public Const BulkPickSlipPrintingFormat As String = "BULK_PICKSLIP_PRINTING_FORMAT"
    ''' <summary>
    ''' PO is kept as an abbreviation inside the key, so a search for PURCHASE_ORDER in the data
    ''' does not find this list.
    ''' </summary>
    Public Const BulkPOSortOrder As String = "BULK_PO_SORT_ORDER"
    ''' <summary>
    ''' CARRIER and THIRD_PARTY_CARRIER are separate keys. The single word CARRIER also appears
    ''' inside THIRD_PARTY_CARRIER and MF_SENDTOCARRIER_DETAIL, so a substring search for CARRIER
    ''' returns all three.
    ''' </summary>
    Public Const Carrier As String = "CARRIER"
    ''' <summary>
    ''' Copy-count lists are spread over several prefixes: CASH_RECEIPT_ here, CONSIGNMENT_COPIES,
    ''' MAN_INVOICE_COPIES, the SO_ copies keys, PURCHASE_CREDIT_INVOICE_COPIES and
    ''' STOCK_MOVEMENT_TRANSFER_COPIES. Only a search for the word COPIES finds them all.
    ''' </summary>
    Public Const CashReceiptPrintCopies As String = "CASH_RECEIPT_PRINT_COPIES"
    Public Const CashReceiptPrintFormat As String = "CASH_RECEIPT_PRINT_FORMAT"
    Public Const CashReceiptStatus As String = "CASH_RECEIPT_STATUS"
    ''' <summary>
    ''' Consignment keys use both the CN_ and CONSIGNMENT_ prefixes, so a search for either prefix
    ''' in the data finds only part of the consignment lists.
    ''' </summary>
    Public Const ChargeMethod_Consignment As String = "CN_CHARGE_METHOD"
    Public Const ChargeOrCostType As String = "CHARGE_OR_COST_TYPE"
    Public Const ChargeType As String = "CHARGE_TYPE"
    Public Const ChargeTypeFeatures As String = "CHARGE_TYPE_FEATURES"
    Public Const ChassisStatus As String = "CHASSIS_STATUS"
    Public Const ChassisType As String = "CHASSIS_TYPE"
    ''' <summary>
    ''' The stored key spells CHECK, while the cheque lists that follow spell CHEQUE. A search for
    ''' CHEQUE does not find this list.
    ''' </summary>
    Public Const CheckContinuation As String = "CHECK_CONTINUATION"
    ''' <summary>
    ''' CHEQUE_RUN_CHEQUE_STATUS and CHEQUE_STATUS are two separate lists. Because the word
    ''' CHEQUE_STATUS appears inside the longer key, a substring search for CHEQUE_STATUS returns
    ''' both.
    ''' </summary>
    Public Const ChequeRunChequeStatus As String = "CHEQUE_RUN_CHEQUE_STATUS"
    Public Const ChequeStatus As String = "CHEQUE_STATUS"
    Public Const ChequeType As String = "CHEQUE_TYPE"
    Public Const ClientPreferencesFields As String = "CLIENT_PREFERENCES_FIELDS"
    Public Const ClientPreferencesGroupName As String = "CLIENT_PREFERENCES_GROUPNAME"
    ''' <summary>
    ''' Here the member name also starts with CN, so the name and the stored CN_ prefix agree,
    ''' unlike the consignment members whose names spell out Consignment.
    ''' </summary>
    Public Const CNQuoteStatus As String = "CN_QUOTE_STATUS"
    ''' <summary>
    ''' The value is a string literal, so the constant holds the same text as if As String were
    ''' written. COLOUR is distinct from MATERIAL_COLOUR, PRODUCT_COLOUR and the two LANTAVIA colour
    ''' keys, although all of them contain the word COLOUR.
    ''' </summary>
    Public Const Colour = "COLOUR"
    Public Const Commodity As String = "COMMODITY"
    ''' <summary>
    ''' This commodity charge method list is separate from the consignment charge method list, which
    ''' is stored under CN_CHARGE_METHOD.
    ''' </summary>
    Public Const CommodityChargeMethod As String = "COMMODITY_CHARGE_METHOD"
    ''' <summary>
    ''' The stored key ends in DATE_NAMES, not FIELDS. ManifestDateFields and RunSheetDateFields
    ''' follow the same pattern.
    ''' </summary>
    Public Const ConsignDateFields As String = "CONSIGN_DATE_NAMES"
    ''' <summary>
    ''' The stored key shortens FINANCIAL to FIN and drops MENT from CONSIGNMENT.
    ''' ConsignOperationalStatus does the same with OPER, so neither key contains the member name's
    ''' full words.
    ''' </summary>
    Public Const ConsignFinancialStatus As String = "CONSIGN_FIN_STATUS"
    Public Const ConsignmentCopies As String = "CONSIGNMENT_COPIES"
    ''' <summary>
    ''' Consignment, sales and service credits each have a Reason, Scope and Status list under
    ''' parallel keys ending _CREDIT_REASON, _CREDIT_SCOPE and _CREDIT_STATUS. A caller has to pick
    ''' the prefix that matches the kind of credit, because the three lists of each kind are
    ''' independent.
    ''' </summary>
    Public Const ConsignmentCreditReason As String = "CONSIGNMENT_CREDIT_REASON"
    Public Const ConsignmentCreditScope As String = "CONSIGNMENT_CREDIT_SCOPE"
    Public Const ConsignmentCreditStatus As String = "CONSIGNMENT_CREDIT_STATUS"
    Public Const ConsignmentDisplayOptions As String = "CONSIGNMENT_DISPLAY_OPTIONS"
    ''' <summary>
    ''' Another consignment key stored under CN_ rather than CONSIGNMENT_.
    ''' </summary>
    Public Const ConsignmentDuplicateType As String = "CN_DUPLICATE_TYPE"
    Public Const ConsignmentFormField As String = "CONSIGNMENT_FORM_FIELD"
    ''' <summary>
    ''' Import exception lists exist for consignments and customer orders, and stock orders have an
    ''' exception list without IMPORT in its key. A search for IMPORT_EXCEPTION therefore finds only
    ''' the first two.
    ''' </summary>
    Public Const ConsignmentImportExceptionType As String = "CONSIGNMENT_IMPORT_EXCEPTION_TYPE"
    Public Const ConsignmentLabelFormats As String = "CONSIGNMENT_LABEL_FORMATS"
    Public Const ConsignmentNumberStatus As String = "CONSIGNMENT_NUMBER_STATUS"
    Public Const ConsignmentPickupOption As String = "CONSIGNMENT_PICKUP_OPTION"
    ''' <summary>
    ''' Prefix lists sit under three unrelated keys, CONSIGNMENT_PREFIX, PACKAGE_NUM_PREFIX and
    ''' GS1_PREFIX. They are distinct lists.
    ''' </summary>
    Public Const ConsignmentPrefix As String = "CONSIGNMENT_PREFIX"
    Public Const ConsignmentPriceAdviceType As String = "CONSIGNMENT_PRICE_ADVICE_TYPE"
    Public Const ConsignOperationalStatus As String = "CONSIGN_OPER_STATUS"
    ''' <summary>
    ''' Stored under CN_ with the shortened REQ, so it is missed by searches for CONSIGN or REQUEST.
    ''' </summary>
    Public Const ConsignPickupRequestStatus As String = "CN_PICKUP_REQ_STATUS"
    ''' <summary>
    ''' CONTAINER_TRACKING_STATUS ends with the same text as the separate TRACKING_STATUS key. A
    ''' suffix search for TRACKING_STATUS returns both lists.
    ''' </summary>
    Public Const ContainerTrackingStatus As String = "CONTAINER_TRACKING_STATUS"
    Public Const ContainerType As String = "CONTAINER_TYPE"
    Public Const CostDisplayMethod As String = "COST_DISPLAY_METHOD"
    Public Const CostOfSalesPrintFormat As String = "COST_OF_SALES_PRINT_FORMAT"
    Public Const CostUpdateMethod As String = "COST_UPDATE_METHOD"
    Public Const Country As String = "COUNTRY"
    Public Const CreditCardTypes As String = "CREDIT_CARD_TYPES"
    Public Const CreditorAccountStatus As String = "CREDITOR_ACCOUNT_STATUS"
    ''' <summary>
    ''' The creditor and debtor ATB keys mirror each other, with the same words after CREDITOR_ or
    ''' DEBTOR_ and the joined PRINTFORMAT ending. Changing the form of one side breaks that
    ''' symmetry for anything that builds the key from a shared suffix.
    ''' </summary>
    Public Const CreditorDetailATBPrintFormat As String = "CREDITOR_DETAIL_ATB_PRINTFORMAT"
    ''' <summary>
    ''' Creditor and debtor ageings are kept as two lists, this one and DebtorDueAgeings, under
    ''' separate keys.
    ''' </summary>
    Public Const CreditorDueAgeings As String = "CREDITOR_DUE_AGEINGS"
    Public Const CreditorDueDetailATBPrintFormat As String = "CREDITOR_DUE_DETAIL_ATB_PRINTFORMAT"
    Public Const CreditorGroup As String = "CREDITOR_GROUP"
    Public Const CreditorInvoiceExport As String = "CREDITOR_INVOICE_EXPORT"
    Public Const CreditorInvoiceType As String = "CREDITOR_INVOICE_TYPE"
    ''' <summary>
    ''' The member name ends at Print, but the stored key ends in PRINTFORMAT and shortens
    ''' TRANSACTION to TXN.
    ''' </summary>
    Public Const CreditorOutstandingTxnPrint As String = "CREDITOR_OUTSTANDING_TXN_PRINTFORMAT"
    ''' <summary>
    ''' TRANSACTION is stored as TXN, here and in the debtor counterpart. A search on the full word
    ''' finds neither list.
    ''' </summary>
    Public Const CreditorTransactionRecordType As String = "CREDITOR_TXN_RECORD_TYPE"
    Public Const CreditorType As String = "CREDITOR_TYPE"
    Public Const CreditType As String = "CREDIT_TYPE"
    ''' <summary>
    ''' Each CRM_ member keeps its underscore in the value. Words after the prefix are split as in
    ''' the member name, so CRM_NOTES_TYPE has an underscore while the RMS_ keys further down join
    ''' theirs.
    ''' </summary>
    Public Const CRM_Category As String = "CRM_CATEGORY"
    Public Const CRM_Code As String = "CRM_CODE"
    Public Const CRM_NotesType As String = "CRM_NOTES_TYPE"
    Public Const CRM_ProgressionStatus As String = "CRM_PROGRESSION_STATUS"
    Public Const CRM_ReferenceType As String = "CRM_REFERENCE_TYPE"
    Public Const CRM_Status As String = "CRM_STATUS"
    Public Const CurrencyType As String = "CURRENCY_TYPE"
    Public Const CustomerGroup As String = "CUSTOMER_GROUP"
    ''' <summary>
    ''' Declared without an As clause like a few others. Its long value still follows the
    ''' CUSTOMER_ORDER_ prefix of its neighbours.
    ''' </summary>
    Public Const CustomerOrderConfirmationFileType = "CUSTOMER_ORDER_CONFIRMATION_FILE_TYPE"
    Public Const CustomerOrderDespatchPrinter As String = "CUSTOMER_ORDER_DESPATCH_PRINTER"
    ''' <summary>
    ''' The stored key spells FINANCIAL in full, while the purchase order, purchase credit and stock
    ''' order keys shorten it to FIN. A search for FIN_STATUS misses this list and the sales order
    ''' one.
    ''' </summary>
    Public Const CustomerOrderFinStatus As String = "CUSTOMER_ORDER_FINANCIAL_STATUS"
    Public Const CustomerOrderImportExceptionType As String = "CUSTOMER_ORDER_IMPORT_EXCEPTION_TYPE"
    ''' <summary>
    ''' The stored key names the physical status. The financial status is a separate list under
    ''' CustomerOrderFinStatus, so the two must not be swapped.
    ''' </summary>
    Public Const CustomerOrderStatus As String = "CUSTOMER_ORDER_PHYSICAL_STATUS"
    Public Const CustomerPalletAccount As String = "CUSTOMER_PALLET_ACCOUNT"
    ''' <summary>
    ''' Pick slip keys appear as CUSTOMER_PICK_SLIP, SALES_PICK_SLIP, SALES_BULK_PICK_SLIP and,
    ''' joined, BULK_PICKSLIP_PRINTING_FORMAT. A search for PICK_SLIP misses the last one.
    ''' </summary>
    Public Const CustomerPickSlip As String = "CUSTOMER_PICK_SLIP"
    Public Const CustomerProductPriceList As String = "CUSTOMER_PRODUCT_PRICE_LIST"
    ''' <summary>
    ''' The database keys differ in form. DATABASEGROUP is one word, while the reference type key
    ''' abbreviates to DB_ and joins REFERENCETYPE.
    ''' </summary>
    Public Const DatabaseGroup As String = "DATABASEGROUP"
    Public Const DatabaseReferenceType As String = "DB_REFERENCETYPE"
    Public Const DataCaptureStatus As String = "DATA_CAPTURE_STATUS"
    Public Const DataType As String = "DATA_TYPE"
    Public Const DateRangeCheck As String = "DATE_RANGE_CHECK"
    ''' <summary>
    ''' DayOfWeek is also the name of a type in the System namespace. Where that namespace is
    ''' imported, write clsParamName.DayOfWeek to get this string rather than the enumeration.
    ''' </summary>
    Public Const DayOfWeek As String = "DAYOFWEEK"
    Public Const DebitCredit As String = "DEBIT_CREDIT"
    ''' <summary>
    ''' The invoice-only key begins with the whole text of this one. A prefix match on
    ''' DEBTOR_ACCOUNT_PRINTINGFORMAT therefore returns both lists, so callers must compare the full
    ''' key.
    ''' </summary>
    Public Const DebtorAccountPrintingFormat As String = "DEBTOR_ACCOUNT_PRINTINGFORMAT"
    Public Const DebtorAccountPrintingFormat_InvoiceOnly As String = "DEBTOR_ACCOUNT_PRINTINGFORMAT_INVOICEONLY"
    Public Const DebtorAccountStatus As String = "DEBTOR_ACCOUNT_STATUS"
    Public Const DebtorDetailATBPrintFormat As String = "DEBTOR_DETAIL_ATB_PRINTFORMAT"
    Public Const DebtorDueAgeings As String = "DEBTOR_DUE_AGEINGS"
    Public Const DebtorDueDetailATBPrintFormat As String = "DEBTOR_DUE_DETAIL_ATB_PRINTFORMAT"
    Public Const DebtorJournalReason As String = "DEBTOR_JOURNAL_REASON"
    ''' <summary>
    ''' DEBTOR_PRICING is likewise the leading text of DEBTOR_PRICING_METHOD. The two lists are read
    ''' separately, and only an exact comparison tells them apart.
    ''' </summary>
    Public Const DebtorPricing As String = "DEBTOR_PRICING"
    Public Const DebtorPricingMethod As String = "DEBTOR_PRICING_METHOD"
    Public Const DebtorTransactionRecordType As String = "DEBTOR_TXN_RECORD_TYPE"
    ''' <summary>
    ''' The stored key is shortened to FILE_DIR.
    ''' </summary>
    Public Const DefaultDirectory As String = "DEFAULT_FILE_DIR"
    ''' <summary>
    ''' This key shortens DEFAULT to DEF, while the neighbouring default keys spell it out. A prefix
    ''' match on DEFAULT_ misses it.
    ''' </summary>
    Public Const DefaultDisplayInTree As String = "DEF_DISPLAY_IN_TREE"
    Public Const DefaultFileType As String = "DEFAULT_FILE_TYPE"
    Public Const DefaultMFGRates As String = "DEFAULT_MFG_RATES"
    Public Const DeliveryCondition As String = "DELIVERY_CONDITION"
    Public Const DeliveryMethod As String = "DELIVERY_METHOD"
    ''' <summary>
    ''' Unlike DELIVERY_CONDITION and DELIVERY_METHOD, this key joins all three words into one.
    ''' </summary>
    Public Const DeliveryPerformanceReport As String = "DELIVERYPERFORMANCEREPORT"
    ''' <summary>
    ''' The stored key is shortened to DELIV.
    ''' </summary>
    Public Const DeliveryZone As String = "DELIV_ZONE"
    Public Const Denomination As String = "DENOMINATION"
    ''' <summary>
    ''' The DG_ keys join some words, as in PACKGROUP and SUBCLASS, and separate others, as in
    ''' EQUIVALENT_FREIGHT_TYPES. Match the stored form exactly.
    ''' </summary>
    Public Const DGClass As String = "DG_CLASS"
    Public Const DGEquivalentFreightTypes As String = "DG_EQUIVALENT_FREIGHT_TYPES"
    Public Const DGPackGroup As String = "DG_PACKGROUP"
    Public Const DGProtection As String = "DG_PROTECTION"
    Public Const DGSubClass As String = "DG_SUBCLASS"
    ''' <summary>
    ''' The stored key uses the DD_ abbreviation in place of DIRECTDEBIT, unlike
    ''' DirectDebitRegisterStatus below it.
    ''' </summary>
    Public Const DirectDebit_EFT_Parameters As String = "DD_EFT_PARAMETERS"
    ''' <summary>
    ''' Here DIRECTDEBITREGISTER is one run of letters, so neither DIRECT_DEBIT nor the DD_ form
    ''' used by the EFT parameters key finds it.
    ''' </summary>
    Public Const DirectDebitRegisterStatus As String = "DIRECTDEBITREGISTER_STATUS"
    Public Const DirectoryType As String = "DIRECTORY_TYPE"
    Public Const DocumentationStatus As String = "DOCUMENTATION_STATUS"
    Public Const DocumentationType As String = "DOCUMENTATION_TYPE"
    ''' <summary>
    ''' The document keys put FIELD_MATCH at the end, while the email keys below put it straight
    ''' after EMAIL_. A search for a FIELD_MATCH_ prefix after DOCUMENT_ finds nothing.
    ''' </summary>
    Public Const DocumentCompanyInfoFieldMatch As String = "DOCUMENT_COMPANY_INFO_FIELD_MATCH"
    Public Const DocumentDebtorFieldMatch As String = "DOCUMENT_DEBTOR_FIELD_MATCH"
    Public Const DocumentFile As String = "DOCUMENT_FILE"
    ''' <summary>
    ''' Reference type keys in this area vary. This one is DOCUMENT_REF_TYPE, and the storage one
    ''' shortens DOCUMENT to DOC. The storage category key spells DOCUMENT_STORAGE in full, so the
    ''' two storage lists do not share a prefix.
    ''' </summary>
    Public Const DocumentReferenceType As String = "DOCUMENT_REF_TYPE"
    Public Const DocumentSectionsSetting As String = "DOCUMENT_SECTIONS_SETTING"
    Public Const DocumentStorageCategory As String = "DOCUMENT_STORAGE_CATEGORY"
    Public Const DocumentStorageReferenceType As String = "DOC_STORAGE_REF_TYPE"
    Public Const DocumentTemplateLocation As String = "DOCUMENT_TEMPLATE_LOCATION"
    ''' <summary>
    ''' The member name capitalises Time, but the stored key joins DOWNTIME as one word.
    ''' </summary>
    Public Const DownTimeReason As String = "DOWNTIME_REASON"
    Public Const DriverCategory As String = "DRIVER_CATEGORY"
    Public Const DriverContract As String = "DRIVER_CONTRACT"
    Public Const DriverEmployeeGroup As String = "DRIVER_EMPLOYEE_GROUP"
    Public Const DriverPaymentType As String = "DRIVER_PAYMENT_TYPE"
    Public Const DriverStatus As String = "DRIVER_STATUS"
    Public Const DriverTallyPrintingFormat As String = "DRIVER_TALLY_PRINTING_FORMAT"
    Public Const DueDateCalcMethods As String = "DUE_DATE_CALC_METHODS"
    ''' <summary>
    ''' The value is the member name uppercased with FORM and OVERRIDE split by an underscore.
    ''' </summary>
    Public Const DWZ_FormOverride As String = "DWZ_FORM_OVERRIDE"
    ''' <summary>
    ''' DEBTORCODE is joined in the value, while EDI and MAPPING are split off by underscores as in
    ''' the member name.
    ''' </summary>
    Public Const EDI_DebtorCode_Mapping As String = "EDI_DEBTORCODE_MAPPING"
    Public Const EDIFACTDefaults As String = "EDIFACT_DEFAULTS"
    Public Const EditorType As String = "EDITOR_TYPE"
    ''' <summary>
    ''' The stored key ends in _TYPE even though the member name does not. Telephone follows the
    ''' same pattern.
    ''' </summary>
    Public Const Email As String = "EMAIL_TYPE"
    Public Const EmailAttachFileType As String = "EMAIL_ATTACH_FILE_TYPE"
    ''' <summary>
    ''' The credit notes and statement keys both start with the full text of this one. A prefix
    ''' match on EMAIL_FIELD_MATCH_DEBTOR returns three lists, so lookups must use the exact key.
    ''' </summary>
    Public Const EmailFieldMatchDebtor As String = "EMAIL_FIELD_MATCH_DEBTOR"
    Public Const EmailFieldMatchDebtor_CreditNotes As String = "EMAIL_FIELD_MATCH_DEBTOR_CREDITNOTES"
    Public Const EmailFieldMatchDebtor_Statement As String = "EMAIL_FIELD_MATCH_DEBTOR_STATEMENT"
    Public Const EmailFieldMatchDepot As String = "EMAIL_FIELD_MATCH_DEPOT"
    Public Const EmailFieldMatchPalletLoad As String = "EMAIL_FIELD_MATCH_PALLETLOAD"
    Public Const EmailFieldMatchWebuser As String = "EMAIL_FIELD_MATCH_WEBUSER"
    ''' <summary>
    ''' EMAILING_TYPE is a separate list from EMAIL_TYPE, which is held by the member named Email.
    ''' The two member names do not show that both lists are email types.
    ''' </summary>
    Public Const EmailingType As String = "EMAILING_TYPE"
    ''' <summary>
    ''' The email log keys join EMAILLOG and EMAILLOGDETAIL. The run type and status lists for the
    ''' log and for its detail are four separate lists, and EMAILLOG_ as a prefix does not match the
    ''' EMAILLOGDETAIL_ keys.
    ''' </summary>
    Public Const EmailLogDetailRunType As String = "EMAILLOGDETAIL_RUN_TYPE"
    Public Const EmailLogDetailStatus As String = "EMAILLOGDETAIL_STATUS"
    Public Const EmailLogRunType As String = "EMAILLOG_RUN_TYPE"
    Public Const EmailLogStatus As String = "EMAILLOG_STATUS"
    Public Const EmailSetup As String = "EMAIL_SETUP"
    Public Const EmailTemplate As String = "EMAIL_TEMPLATE"
    Public Const EmployeeType As String = "EMPLOYEE_TYPE"
    Public Const EngineMake As String = "ENGINE_MAKE"
    ''' <summary>
    ''' The stored key says DATES, not DATE_NAMES, matching the key on the next line.
    ''' </summary>
    Public Const EquivSupportDateNamesIssueToTask As String = "EQUIV_SUPPORT_DATES_ISSUE_TO_TASK"
    ''' <summary>
    ''' The two equivalence keys differ only in direction, ISSUE_TO_TASK against TASK_TO_ISSUE. They
    ''' are separate lists and must not be swapped.
    ''' </summary>
    Public Const EquivSupportDatesTaskToIssue As String = "EQUIV_SUPPORT_DATES_TASK_TO_ISSUE"
    Public Const ExcessWeightLimit As String = "EXCESS_WEIGHT_LIMIT"
    Public Const ExciseDuty As String = "EXCISE_DUTY"
    Public Const ExciseProdPrintFormat As String = "EXCISE_PROD_PRINT_FORMAT"
    ''' <summary>
    ''' Export_File_Info and Export_Mailing_Type keep their underscores in the values.
    ''' ALTERNATE_EXPORT_DETAILS and the other export keys start with other words.
    ''' </summary>
    Public Const Export_File_Info As String = "EXPORT_FILE_INFO"
    Public Const Export_Mailing_Type As String = "EXPORT_MAILING_TYPE"
    Public Const FatigueReason As String = "FATIGUE_REASON"
    Public Const FatigueScheme As String = "FATIGUE_SCHEME"
    ''' <summary>
    ''' This member starts with W but sits among the F members. Position in the class has no effect
    ''' on the value.
    ''' </summary>
    Public Const WELNEVIKRegisterStatus As String = "WELNEVIK_REGISTER_STATUS"
    Public Const FieldNames As String = "FIELD_NAMES"
    Public Const FieldType As String = "FIELD_TYPE"
    ''' <summary>
    ''' FIELD_VALIDATION is the leading text of FIELD_VALIDATION_EVENT and FIELD_VALIDATION_TYPE.
    ''' Only an exact comparison selects one of the three lists.
    ''' </summary>
    Public Const FieldValidation As String = "FIELD_VALIDATION"
    Public Const FieldValidationEvent As String = "FIELD_VALIDATION_EVENT"
    Public Const FieldValidationType As String = "FIELD_VALIDATION_TYPE"
    Public Const FleetGroup As String = "FLEET_GROUP"
    Public Const FMLCostReportPrintFormat As String = "FML_COST_REPORT_PRINT_FORMAT"
    Public Const FMLStockReqPrintFormat As String = "FML_STOCK_REQ_PRINT_FORMAT"
    ''' <summary>
    ''' Font and FontStyle share names with types in System.Drawing. Where that namespace is
    ''' imported, qualify them with clsParamName to get these strings.
    ''' </summary>
    Public Const Font As String = "FONT"
    Public Const FontStyle As String = "FONT_STYLE"
    Public Const ForecastingMethod As String = "FORECASTING_METHOD"
    Public Const FormModifier As String = "FORM_MODIFIER"
    Public Const FormModifierContext As String = "FORM_MODIFIER_CONTEXT"
    Public Const FormulaCost As String = "FORMULA_COST"
    Public Const FormulaPrintFormat As String = "FORMULA_PRINT_FORMAT"
    Public Const Franchise As String = "FRANCHISE"
    ''' <summary>
    ''' FREIGHT_TYPE is separate from DG_EQUIVALENT_FREIGHT_TYPES. Only the second is plural.
    ''' </summary>
    Public Const FreightType As String = "FREIGHT_TYPE"
    Public Const FrequencyType As String = "FREQUENCY_TYPE"
    ''' <summary>
    ''' ACCOUNTCARD is joined here, unlike the other FUEL_ keys. The transaction type key also
    ''' shortens TRANSACTION to TRANS while the status key spells it out, so the two fuel
    ''' transaction lists share no common prefix beyond FUEL_.
    ''' </summary>
    Public Const FuelAccountCard As String = "FUEL_ACCOUNTCARD"
    Public Const FuelLocation As String = "FUEL_LOCATION"
    Public Const FuelPaymentType As String = "FUEL_PAYMENT_TYPE"
    Public Const FuelPriceRange As String = "FUEL_PRICE_RANGE"
    Public Const FuelTransactionStatus As String = "FUEL_TRANSACTION_STATUS"
    Public Const FuelTransType As String = "FUEL_TRANS_TYPE"
    Public Const FuelType As String = "FUEL_TYPE"
    ''' <summary>
    ''' The stored key drops the INV part of the member name.
    ''' </summary>
    Public Const GenericInvLineMessage As String = "GENERIC_LINE_MESSAGE"
    Public Const GenericMultiDocument As String = "GENERIC_MULTI_DOCUMENT"
    Public Const GivexIntegration As String = "GIVEX_INTEGRATION"
    ''' <summary>
    ''' Member names in the GL group appear both with and without an underscore after GL, for
    ''' example GL_Location and GLAccountType. Every stored key still starts with GL_.
    ''' </summary>
    Public Const GL_CostCentreGroup As String = "GL_COST_CENTRE_GROUP"
    Public Const GL_Location As String = "GL_LOCATION"
    Public Const GL_LocationGroup As String = "GL_LOCATION_GROUP"
    Public Const GL_Period_Status As String = "GL_PERIOD_STATUS"
    Public Const GLAccountType As String = "GL_ACCOUNT_TYPE"
    Public Const GLBalAccPrintingFormat As String = "GL_BAL_ACC_PRINTINGFORMAT"
    Public Const GLCashFlowPrintingFormat As String = "GL_CASH_FLOW_PRINTINGFORMAT"
    ''' <summary>
    ''' The stored key is plural.
    ''' </summary>
    Public Const GLFormat As String = "GL_FORMATS"
    Public Const GLMappingType As String = "GL_MAPPING_TYPE"
    Public Const GLMatrix_Name As String = "GL_MATRIX_NAME"
    Public Const GLPLAccPrintingFormat As String = "GL_PL_ACC_PRINTINGFORMAT"
    Public Const GLPrintingFormatReportType As String = "GL_PRINTING_FORMAT_REPORT_TYPE"
    Public Const GLReportingAccounts As String = "GL_REPORTING_ACCOUNTS"
    ''' <summary>
    ''' The stored key shortens TRIAL_BALANCE to TRIALBAL and ends in PRINTINGFORMAT, which the
    ''' member name does not show.
    ''' </summary>
    Public Const GLTrialBalanceFormat As String = "GL_TRIALBAL_PRINTINGFORMAT"
    Public Const GM_Supplier As String = "GM_SUPPLIER"
    ''' <summary>
    ''' The member name contains Consignment, but the key is stored under GPS_. A CONSIGNMENT_
    ''' prefix search misses it.
    ''' </summary>
    Public Const GPS_Consignment_Status As String = "GPS_CONSIGNMENT_STATUS"
    Public Const GradeLocation As String = "GRADE_LOCATION"
    Public Const GradesForReporting As String = "GRADES_FOR_REPORTING"
    ''' <summary>
    ''' GRIDCONFIG is one word in the key. SyncConfig keys further down follow the same joined form.
    ''' </summary>
    Public Const GridConfigVariables As String = "GRIDCONFIG_VARIABLES"
    Public Const GS1Prefix As String = "GS1_PREFIX"
    Public Const GstPaymentMethod As String = "GST_PAYMENT_METHOD"
    ''' <summary>
    ''' The LANTAVIA block mixes two forms. Upper-case keys with an underscore after the prefix,
    ''' like this one, sit beside mixed-case DataMap keys, so no single prefix with consistent
    ''' casing covers the whole block.
    ''' </summary>
    Public Const LANTAVIA_Module As String = "LANTAVIA_MODULE"
    ''' <summary>
    ''' Mixed-case value whose last part is Type, not FileType. Wherever the key comparison is
    ''' case-sensitive, stored rows must use exactly this casing, unlike the upper-case keys around
    ''' it.
    ''' </summary>
    Public Const LANTAVIADataMap_FileType As String = "LANTAVIADataMap_Type"
    ''' <summary>
    ''' This mixed-case key and the one after it need the exact casing shown wherever comparison is
    ''' case-sensitive, as noted for the file type key above.
    ''' </summary>
    Public Const LANTAVIADataMap_Schema As String = "LANTAVIADataMap_Schema"
    Public Const LANTAVIADataMap_Select As String = "LANTAVIADataMap_Select"
    Public Const LANTAVIAField As String = "LANTAVIA_FIELD"
    Public Const LANTAVIAFormsReportDestination As String = "LANTAVIA_FORMS_REPORT_DESTINATION"
    Public Const LANTAVIAFormsReportFormat As String = "LANTAVIA_FORMS_REPORT_FORMAT"
    Public Const LANTAVIAFormsReportItem As String = "LANTAVIA_FORMS_REPORT_ITEM"
    Public Const LANTAVIAFormsType As String = "LANTAVIA_FORMS_TYPE"
    Public Const LANTAVIAMobilityColour As String = "LANTAVIA_MOBILITY_COLOUR"
    Public Const LANTAVIASystemColour As String = "LANTAVIA_SYSTEM_COLOUR"
    ''' <summary>
    ''' IMAGE_DOCUMENT_TYPE is unrelated to DOCUMENTATION_TYPE in storage, although both describe
    ''' document kinds by their names.
    ''' </summary>
    Public Const ImageDocumentType As String = "IMAGE_DOCUMENT_TYPE"
    Public Const ImageFormat As String = "IMAGE_FORMAT"
    Public Const ImageSizes As String = "IMAGE_SIZES"
    Public Const ImageStoreReferenceType As String = "IMAGE_STORE_REFERENCE_TYPE"
    ''' <summary>
    ''' IMPORT_DIRECTORIES and IMPORT_DIRECTORY_TYPE differ in their second word's form. A prefix
    ''' match on IMPORT_DIRECTORY_ finds only the type list, because IES is not followed by an
    ''' underscore.
    ''' </summary>
    Public Const ImportDirectories As String = "IMPORT_DIRECTORIES"
    Public Const ImportDirectoryType As String = "IMPORT_DIRECTORY_TYPE"
    ''' <summary>
    ''' Three import map keys share IMPORT_MAP_. The mapping type key below is joined as
    ''' IMPORTMAPPINGTYPE, so that prefix misses it.
    ''' </summary>
    Public Const ImportMapColumnMapping As String = "IMPORT_MAP_COLUMNMAPPING"
    Public Const ImportMapCommodity As String = "IMPORT_MAP_COMMODITY"
    Public Const ImportMappingType As String = "IMPORTMAPPINGTYPE"
    Public Const ImportMapSenderReceiver As String = "IMPORT_MAP_SENDERRECEIVER"
    Public Const ImportTemplateNames As String = "IMPORT_TEMPLATE_NAMES"
    Public Const IncidentalType As String = "INCIDENTAL_TYPE"
    Public Const IncoTerms As String = "INCOTERMS"
    Public Const InsurancePolicyType As String = "INSURANCE_POLICY_TYPE"
    Public Const Interface_Config As String = "INTERFACE_CONFIG"
    Public Const InternalPricingCode As String = "INTERNAL_PRICING_CODE"
    Public Const Interval As String = "INTERVAL"
    ''' <summary>
    ''' Date name lists all end in DATE_NAMES in the data. Their member names vary among
    ''' _Date_Names, DateNames and DateFields, so go by the value when adding one.
    ''' </summary>
    Public Const Inventory_Ageing_Date_Names As String = "INVENTORY_AGEING_DATE_NAMES"
    Public Const Inventory_Transaction_Date_Names As String = "INVENTORY_TRANSACTION_DATE_NAMES"
    ''' <summary>
    ''' The stored key uses the INV_ prefix, as does InvoiceReplacementReason. The other invoice
    ''' keys spell out INVOICE.
    ''' </summary>
    Public Const InvoiceCancelReason As String = "INV_CANCEL_REASON"
    Public Const InvoiceDistPrintingFormat As String = "INVOICE_DIST_PRINTINGFORMAT"
    Public Const InvoiceExtraCharges As String = "INVOICE_EXTRA_CHARGES"
    Public Const InvoiceFinanceStatus As String = "INVOICE_FINANCE_STATUS"
    Public Const InvoiceMessage As String = "INVOICE_MESSAGE"
    Public Const InvoiceMethod As String = "INVOICE_METHOD"
    ''' <summary>
    ''' INVOICE_PRINTING_FORMAT is the leading text of the _DETAIL key. An exact comparison is
    ''' needed to read only one of them.
    ''' </summary>
    Public Const InvoicePrintingFormat As String = "INVOICE_PRINTING_FORMAT"
    Public Const InvoicePrintingFormat_Detail As String = "INVOICE_PRINTING_FORMAT_DETAIL"
    Public Const InvoiceRecordType As String = "INVOICE_RECORD_TYPE"
    Public Const InvoiceReplacementReason As String = "INV_REPLACEMENT_REASON"
    Public Const InvoiceRunType As String = "INVOICE_RUN_TYPE"
    Public Const InvoiceStatus As String = "INVOICE_STATUS"
    Public Const InvoiceType As String = "INVOICE_TYPE"
    ''' <summary>
    ''' This key uses the singular ISSUE_, while the other issue keys start with ISSUES_. An ISSUES_
    ''' prefix search misses it.
    ''' </summary>
    Public Const IssuePrint As String = "ISSUE_PRINT"
    Public Const IssuesStatus As String = "ISSUES_STATUS"
    Public Const IssuesTaskType As String = "ISSUES_TASK_TYPE"
    Public Const IssuesType As String = "ISSUES_TYPE"
    ''' <summary>
    ''' Unlike ITVSalesAccounts, this value is all upper case and contains a digit. It is compared
    ''' as written.
    ''' </summary>
    Public Const ITV2LANTAVIA As String = "ITV2LANTAVIA"
    ''' <summary>
    ''' Mixed-case value. Wherever the key comparison is case-sensitive, stored rows must use
    ''' exactly this casing.
    ''' </summary>
    Public Const ITVSalesAccounts As String = "ITVSalesAccounts"
    Public Const JobReferenceMapping As String = "JOB_REFERENCE_MAPPING"
    Public Const JournalDistPrintingFormat As String = "JOURNAL_DIST_PRINTINGFORMAT"
    Public Const JournalExport As String = "JOURNAL_EXPORT"
    ''' <summary>
    ''' The JOURNAL_ keys share a prefix, but the review process status list is separate from
    ''' JOURNAL_STATUS, whose text also ends this key.
    ''' </summary>
    Public Const JournalReviewProcessStatus As String = "JOURNAL_REVIEW_PROCESS_STATUS"
    Public Const JournalStatus As String = "JOURNAL_STATUS"
    Public Const JournalType As String = "JOURNAL_TYPE"
    ''' <summary>
    ''' LAB_TEST is unrelated in storage to the purchase order lab test print format, whose key
    ''' starts with PURCH_ORD_.
    ''' </summary>
    Public Const Lab_Test As String = "LAB_TEST"
    Public Const LabelBarcodeFormat As String = "LABEL_BARCODE_FORMAT"
    Public Const LabelPrinting As String = "LABEL_PRINTING"
    Public Const LabourType As String = "LABOUR_TYPE"
    Public Const Language As String = "LANGUAGE"
    Public Const LicenseType As String = "LICENSE_TYPE"
    ''' <summary>
    ''' At 43 characters this is the longest value here, so any column that stores these keys must
    ''' be at least this wide to hold it without truncation.
    ''' </summary>
    Public Const ListOfColumnsForAddColumnsToSubtotal As String = "LIST_OF_COLUMNS_FOR_ADD_COLUMNS_TO_SUBTOTAL"
    ''' <summary>
    ''' This key starts with LOCAL_, so it sorts and searches apart from MANIFEST_PLANNER even
    ''' though both concern the manifest planner.
    ''' </summary>
    Public Const LocalManifestPlannerCalculationType As String = "LOCAL_MANIFEST_PLANNER_CALCULATION_TYPE"
    ''' <summary>
    ''' This key and the route key below carry no MANIFEST prefix, so searching the data for
    ''' MANIFEST_ misses them.
    ''' </summary>
    Public Const Manifest_LoadType As String = "LOAD_TYPE"
    Public Const Manifest_Planner As String = "MANIFEST_PLANNER"
    ''' <summary>
    ''' The stored key is the single word ROUTE, which is also part of ROUTE_CODE_LINE_TYPE and
    ''' ROUTING_*. A search for ROUTE matches all of them.
    ''' </summary>
    Public Const Manifest_RouteCode As String = "ROUTE"
    Public Const Manifest_Status As String = "MANIFEST_STATUS"
    ''' <summary>
    ''' The SMS status for manifests lives under MANIFEST_SMS_STATUS, apart from SMS_SETUP. A prefix
    ''' match on SMS_ does not return it.
    ''' </summary>
    Public Const Manifest_Sms_Status As String = "MANIFEST_SMS_STATUS"
    Public Const ManifestDateFields As String = "MANIFEST_DATE_NAMES"
    Public Const ManifestExportFormat As String = "MANIFEST_EXPORT_FORMAT"
    ''' <summary>
    ''' The plan print key ends in PRINTFORMAT as one word, while the manifest print key below ends
    ''' in PRINT_FORMAT.
    ''' </summary>
    Public Const ManifestPlanPrintFormat As String = "MANIFEST_PLAN_PRINTFORMAT"
    Public Const ManifestPrintFormat As String = "MANIFEST_PRINT_FORMAT"
    ''' <summary>
    ''' Declared without an As clause. CONNOTE is joined in the value.
    ''' </summary>
    Public Const ManifestScanConNoteSearchField = "MANIFEST_SCAN_CONNOTE_SEARCH_FIELD"
    ''' <summary>
    ''' Manual invoice keys are stored under the MAN_ prefix.
    ''' </summary>
    Public Const ManualInvoiceCopies As String = "MAN_INVOICE_COPIES"
    Public Const ManualInvoiceReportFormat As String = "MAN_INVOICE_REPORTFORMAT"
    Public Const MasterBatchStatus As String = "MASTER_BATCH_STATUS"
    Public Const MaterialColour As String = "MATERIAL_COLOUR"
    ''' <summary>
    ''' MATRIX_TABLE and GL_MATRIX_NAME are separate keys, and only the second carries the GL_
    ''' prefix.
    ''' </summary>
    Public Const Matrix_Table As String = "MATRIX_TABLE"
    Public Const MFGCostUpdateColumns As String = "MFG_COST_UPDATE_COLUMNS"
    Public Const MFGCostUpdateGroups As String = "MFG_COST_UPDATE_GROUPS"
    Public Const MFGJobPrintingFormat As String = "MFG_JOB_PRINTINGFORMAT"
    Public Const MFGJobStatus As String = "MFG_JOB_STATUS"
    ''' <summary>
    ''' VAR is kept as an abbreviation in both the member name and the key.
    ''' </summary>
    Public Const MFGJobVarReason As String = "MFG_JOB_VAR_REASON"
    Public Const MFGPickJobPrintingFormat As String = "MFG_PICK_JOB_PRINTINGFORMAT"
    Public Const MFGPickJobStatus As String = "MFG_PICK_JOB_STATUS"
    ''' <summary>
    ''' Mobile keys start with MOBILE_, while the consignment sort weighting key starts with
    ''' MOBILITY_. A prefix match on MOBILE_ misses that one.
    ''' </summary>
    Public Const MobileDeviceTypes As String = "MOBILE_DEVICE_TYPES"
    Public Const MobileFormats As String = "MOBILE_FORMATS"
    Public Const MobilityConsignmentSortWeighting As String = "MOBILITY_CONSIGNMENT_SORT_WEIGHTING"
    Public Const NonComplianceReason As String = "NON_COMPLIANCE_REASON"
    ''' <summary>
    ''' NUMBER_TRANSLATION and TRANSLATIONS are separate lists. A substring search for TRANSLATION
    ''' returns both.
    ''' </summary>
    Public Const NumberPowerValues As String = "NUMBER_POWER_VALUES"
    Public Const NumberTranslation As String = "NUMBER_TRANSLATION"
    Public Const OffsiteType As String = "OFFSITE_TYPE"
    Public Const OilmanImport As String = "OILMAN_IMPORT"
    Public Const OverheadByPeriod As String = "OVERHEAD_BY_PERIOD"
    Public Const OwnerType As String = "OWNER_TYPE"
    Public Const PackageLabelPrintingFormat As String = "PACKAGE_LABEL_PRINTING_FORMAT"
    Public Const PackageNumberStatus As String = "PACKAGE_NUMBER_STATUS"
    ''' <summary>
    ''' The prefix key shortens NUMBER to NUM, while the status key spells it out. PACKAGE_NUMBER_
    ''' therefore matches only the status list.
    ''' </summary>
    Public Const PackageNumPrefix As String = "PACKAGE_NUM_PREFIX"
    Public Const PackagePrinter As String = "PACKAGE_PRINTER"
    Public Const PackageSheetPrintingFormat As String = "PACKAGE_SHEET_PRINTING_FORMAT"
    Public Const PackageType As String = "PACKAGE_TYPE"
    ''' <summary>
    ''' PAPERKIND is joined in the value even though the member name capitalises Kind.
    ''' </summary>
    Public Const Page_PaperKind As String = "PAGE_PAPERKIND"
    ''' <summary>
    ''' Pallet load keys use PALLET_LOAD_, but the email field match key joins PALLETLOAD. A search
    ''' for PALLET_LOAD misses that one.
    ''' </summary>
    Public Const PalletCompany As String = "PALLET_COMPANY"
    Public Const PalletLoadEmail As String = "PALLET_LOAD_EMAIL"
    Public Const PalletLoadPrintFormat As String = "PALLET_LOAD_PRINT_FORMAT"
    Public Const PalletLoadStatus As String = "PALLET_LOAD_STATUS"
    Public Const PalletTrackReferenceType As String = "PALLET_TRACK_REFERENCE_TYPE"
    Public Const PalletTransferWarningType As String = "PALLET_TRANSFER_WARNING_TYPE"
    Public Const PalletType As String = "PALLET_TYPE"
    Public Const PaymentDetail As String = "PAYMENT_DETAIL"
    ''' <summary>
    ''' PAYMENT_HOLD_LIMITS and PAYMENT_HOLD_REASON share a prefix but are separate lists.
    ''' </summary>
    Public Const PaymentHoldLimits As String = "PAYMENT_HOLD_LIMITS"
    Public Const PaymentHoldReason As String = "PAYMENT_HOLD_REASON"
    Public Const PaymentStatus As String = "PAYMENT_STATUS"
    Public Const PaymentType As String = "PAYMENT_TYPE"
    ''' <summary>
    ''' BAS is at the end of this key, so it is not among the BAS_ lists in a prefix match.
    ''' </summary>
    Public Const PayrollBAS As String = "PAYROLL_BAS"
    ''' <summary>
    ''' Within the PDA_ group the pickup spelling differs. NOT_PICKEDUP joins PICKEDUP, while
    ''' REJECT_PICKUP has PICKUP, so a search for PICKUP finds only the reject reasons.
    ''' </summary>
    Public Const PDACommodityOption As String = "PDA_COMMODITY_OPTION"
    Public Const PDANotPickedUpReason As String = "PDA_NOT_PICKEDUP_REASON"
    Public Const PDARejectPickUpReason As String = "PDA_REJECT_PICKUP_REASON"
    Public Const PickMethod As String = "PICK_METHOD"
    ''' <summary>
    ''' The three POD_ members are written partly or wholly in upper case. Visual Basic identifiers
    ''' are not case-sensitive, so callers may use any casing for the member, but the stored value
    ''' is fixed.
    ''' </summary>
    Public Const POD_Image_Location As String = "POD_IMAGE_LOCATION"
    Public Const POD_ONLINE As String = "POD_ONLINE"
    Public Const POD_OWNER As String = "POD_OWNER"
    ''' <summary>
    ''' Proof-of-delivery keys are stored under the PDA_ prefix, not POD_, alongside the other PDA_
    ''' reason lists.
    ''' </summary>
    Public Const PODNotDeliveredReason As String = "PDA_NOT_DELIVERED_REASON"
    Public Const PODSignatureConditions As String = "PDA_POD_SIGNATURE_CONDITIONS"
    Public Const PopupWarning As String = "POPUP_WARNING"
    ''' <summary>
    ''' A search for POS_ with the underscore finds only the point-of-sale keys. Without the
    ''' underscore, POS also matches POSITIVE_RELEASE_SHEET_PRINT_FORMAT and POSTCODE_TYPE.
    ''' </summary>
    Public Const POSAccountReceiptFormat As String = "POS_ACCOUNT_RECEIPT_FORMAT"
    Public Const POSAttributeReference As String = "POS_ATTRIBUTE_REFERENCE"
    Public Const POSConfig As String = "POS_CONFIG"
    Public Const POSControlDefaults As String = "POS_CONTROL_DEFAULTS"
    Public Const POSInvoicePrintFormat As String = "POS_INVOICE_PRINT_FORMAT"
    Public Const PositiveReleaseSheetPrintFormat As String = "POSITIVE_RELEASE_SHEET_PRINT_FORMAT"
    Public Const POSLaybys As String = "POS_LAYBYS"
    Public Const POSPayoutCategory As String = "POS_PAYOUT_CATEGORY"
    Public Const PostcodeType As String = "POSTCODE_TYPE"
    ''' <summary>
    ''' PREDELIVERY is joined in the value, so a search for PRE_DELIVERY or DELIVERY_ finds nothing.
    ''' </summary>
    Public Const PreDeliveryConfirmResult As String = "PREDELIVERY_CONFIRM_RESULT"
    ''' <summary>
    ''' The stored key says PRICING, not PRICE. The next key says PRICE and ends in TYPE rather than
    ''' Price, so neither value follows its member name.
    ''' </summary>
    Public Const PriceCalcMethod As String = "PRICING_CALC_METHOD"
    Public Const PriceCalcPrice As String = "PRICE_CALC_TYPE"
    ''' <summary>
    ''' PRICING_CODE and PRICINGCODE_TYPE differ in their joining. A prefix match on PRICING_CODE
    ''' returns only the first, and INTERNAL_PRICING_CODE is found only by a substring search.
    ''' </summary>
    Public Const PricingCode As String = "PRICING_CODE"
    Public Const PricingCodeType As String = "PRICINGCODE_TYPE"
    ''' <summary>
    ''' The in-use and modules keys here have the same shape as the signature component pair further
    ''' down, one key ending _IN_USE and one ending _MODULES.
    ''' </summary>
    Public Const PricingInUse As String = "PRICING_IN_USE"
    Public Const PricingItem As String = "PRICING_ITEM"
    Public Const PricingModules As String = "PRICING_MODULES"
    Public Const PricingTable As String = "PRICING_TABLE"
    Public Const PricingTableTypeEnum As String = "PRICING_TABLE_TYPE_ENUM"
    ''' <summary>
    ''' PRINTER is the leading text of PRINTER_AREA. Several other printer lists end in _PRINTER,
    ''' such as SYSTEM_PRINTER and PACKAGE_PRINTER, and are separate.
    ''' </summary>
    Public Const Printer As String = "PRINTER"
    Public Const PrinterArea As String = "PRINTER_AREA"
    ''' <summary>
    ''' PRINTING_FORMATS is the trailing text of PRINTING_DATE_FORMATS only after DATE_. A prefix
    ''' match on PRINTING_ returns both lists.
    ''' </summary>
    Public Const PrintingDateFormats As String = "PRINTING_DATE_FORMATS"
    Public Const PrintingFormats As String = "PRINTING_FORMATS"
    Public Const PrintRequestDocumentType As String = "PRINT_REQUEST_DOCUMENT_TYPE"
    Public Const ProcedureLineType As String = "PROCEDURE_LINE_TYPE"
    ''' <summary>
    ''' The key shortens PRODUCT to PROD, so a PRODUCT_ prefix search misses it.
    ''' </summary>
    Public Const Product_Traceability As String = "PROD_TRACEABILITY"
    Public Const ProductBarCodePrinter As String = "PRODUCT_BARCODE_PRINTER"
    ''' <summary>
    ''' Joined words in these two keys mean that a PRODUCT_ prefix search, with the underscore,
    ''' misses them, as it misses PRODUCTION_ and PRODUCTVOLUMEREPORT_. Without the underscore,
    ''' PRODUCT matches all of these as well.
    ''' </summary>
    Public Const ProductByCustomerPrintFormat As String = "PRODUCTBYCUSTOMER_PRINTFORMAT"
    Public Const ProductByDealerPrintFormat As String = "PRODUCTBYDEALER_PRINTFORMAT"
    Public Const ProductColour As String = "PRODUCT_COLOUR"
    Public Const ProductCostType As String = "PRODUCT_COST_TYPE"
    Public Const ProductFinanceGroup As String = "PRODUCT_FINANCE_GROUP"
    Public Const ProductGrade As String = "PRODUCT_GRADE"
    Public Const ProductGroup As String = "PRODUCT_GROUP"
    Public Const ProductGroupFormula As String = "PRODUCT_GROUP_FORMULA"
    Public Const ProductionPrintFormat As String = "PRODUCTION_PRINT_FORMAT"
    Public Const ProductionRunReportPrintFormat As String = "PRODUCTION_RUN_REPORT_PRINT_FORMAT"
    Public Const ProductLine As String = "PRODUCT_LINE"
    Public Const ProductReportingGroup As String = "PRODUCT_REPORTING_GROUP"
    Public Const ProductSalesGroup As String = "PRODUCT_SALES_GROUP"
    Public Const ProductScanType As String = "PRODUCT_SCAN_TYPE"
    Public Const ProductSize As String = "PRODUCT_SIZE"
    Public Const ProductStyleFormat As String = "PRODUCT_STYLE_FORMAT"
    Public Const ProductType As String = "PRODUCT_TYPE"
    ''' <summary>
    ''' Declared without an As clause, like a few others here. The value is still a string literal
    ''' and is used as a key like the rest.
    ''' </summary>
    Public Const ProductVolumeReportPrintFormat = "PRODUCTVOLUMEREPORT_PRINTFORMAT"
    ''' <summary>
    ''' Profit and loss keys use the P_L_ prefix for these two and for the store print format. The
    ''' multi-group print formats below do not use it.
    ''' </summary>
    Public Const ProfitLossComparison_Company As String = "P_L_COMPARISON_COMPANY"
    Public Const ProfitLossComparison_Store As String = "P_L_COMPARISON_STORE"
    ''' <summary>
    ''' The stored key has no profit-and-loss prefix, so it shows up only under a PRINT_FORMAT
    ''' search.
    ''' </summary>
    Public Const ProfitLossPrintFormat_MultiCostCentreGroup As String = "PRINT_FORMAT_MULTI_COST_CENTRE_GROUP"
    Public Const ProfitLossPrintFormat_MultiLocationGroup As String = "PRINT_FORMAT_MULTI_LOCATION_GROUP"
    Public Const ProfitLossPrintFormat_Store As String = "P_L_PRINT_FORMAT_STORE"
    ''' <summary>
    ''' A separate list from ProfitLossPrintFormat_Store above, under a differently ordered key. The
    ''' two are not interchangeable.
    ''' </summary>
    Public Const ProfitLossPrintFormat_Store_New As String = "STORE_PL_PRINT_FORMAT"
    ''' <summary>
    ''' Profit and loss keys take three forms: P_L_ as noted above, STORE_PL_, and PROFIT_LOSS_
    ''' here. No single search term finds every profit and loss list.
    ''' </summary>
    Public Const ProfitLossPrintType As String = "PROFIT_LOSS_PRINT_TYPE"
    Public Const ProgramUpdateDates As String = "PROGRAM_UPDATE_DATES"
    Public Const PromotionType As String = "PROMOTION_TYPE"
    Public Const PromptPaymentPrintFormat As String = "PROMPT_PAYMENT_PRINT_FORMAT"
    Public Const PromptPaymentStatus As String = "PROMPT_PAYMENT_STATUS"
    Public Const PurchaseCategory As String = "PURCHASE_CATEGORY"
    Public Const PurchaseCharge As String = "PURCHASE_CHARGE"
    Public Const PurchaseCostUpdateStatus As String = "PURCHASE_COST_UPDATE_STATUS"
    ''' <summary>
    ''' PURCHASE_CREDIT_ is shared by this block of keys. They are independent lists despite the
    ''' common prefix.
    ''' </summary>
    Public Const PurchaseCreditDateNames As String = "PURCHASE_CREDIT_DATE_NAMES"
    Public Const PurchaseCreditExtraCharge As String = "PURCHASE_CREDIT_EXTRA_CHARGE"
    ''' <summary>
    ''' FINANCIAL is shortened to FIN here and in the purchase order key, unlike the customer and
    ''' sales order keys.
    ''' </summary>
    Public Const PurchaseCreditFinStatus As String = "PURCHASE_CREDIT_FIN_STATUS"
    Public Const PurchaseCreditInvoiceCopies As String = "PURCHASE_CREDIT_INVOICE_COPIES"
    Public Const PurchaseCreditInvoicePrintFormat As String = "PURCHASE_CREDIT_INVOICE_PRINT_FORMAT"
    Public Const PurchaseCreditPickSlipPrintFormat As String = "PURCHASE_CREDIT_PICKSLIP_PRINT_FORMAT"
    Public Const PurchaseCreditReason As String = "PURCHASE_CREDIT_REASON"
    Public Const PurchaseCreditRequestPrintFormat As String = "PURCHASE_CREDIT_REQUEST_PRINT_FORMAT"
    Public Const PurchaseCreditStatus As String = "PURCHASE_CREDIT_STATUS"
    Public Const PurchaseForecastBySupplierPrintFormat As String = "PURCHASE_FORECAST_BY_SUPPLIER_PRINT_FORMAT"
    ''' <summary>
    ''' Two independent lists. The digit is part of each key.
    ''' </summary>
    Public Const PurchaseMessage1 As String = "PURCHASE_MESSAGE_1"
    Public Const PurchaseMessage2 As String = "PURCHASE_MESSAGE_2"
    Public Const PurchaseOrderAuthLevel As String = "PURCHASE_ORDER_AUTH_LEVEL"
    Public Const PurchaseOrderDateNames As String = "PURCHASE_ORDER_DATE_NAMES"
    Public Const PurchaseOrderFinStatus As String = "PURCHASE_ORDER_FIN_STATUS"
    ''' <summary>
    ''' The date names key says LINES, plural, while the status key just below says LINE. A search
    ''' for PURCHASE_ORDER_LINE_ misses the date names list.
    ''' </summary>
    Public Const PurchaseOrderLinesDateNames As String = "PURCHASE_ORDER_LINES_DATE_NAMES"
    Public Const PurchaseOrderLineStatus As String = "PURCHASE_ORDER_LINE_STATUS"
    Public Const PurchaseOrderPrintFormat As String = "PURCHASE_ORDER_PRINT_FORMAT"
    ''' <summary>
    ''' The member name ends at Print, while the key ends in PRINT_FORMAT.
    ''' </summary>
    Public Const PurchaseOrderReceiptPrint As String = "PURCHASE_ORDER_RECEIPT_PRINT_FORMAT"
    Public Const PurchaseOrderStatus As String = "PURCHASE_ORDER_STATUS"
    Public Const PurchaseOrderType As String = "PURCHASE_ORDER_TYPE"
    Public Const PurchaseReceiptPrinter As String = "PURCHASE_RECEIPT_PRINTER"
    Public Const PurchaseRequestLineStatus As String = "PURCHASE_REQUEST_LINE_STATUS"
    Public Const PurchaseRequestPrintFormat As String = "PURCHASE_REQUEST_PRINT_FORMAT"
    Public Const PurchaseRequestStatus As String = "PURCHASE_REQUEST_STATUS"
    Public Const PurchaseRequestType As String = "PURCHASE_REQUEST_TYPE"
    ''' <summary>
    ''' Both PURCHASE and ORDER are shortened in this key, so searches for PURCHASE_ or
    ''' PURCHASE_ORDER_ miss it.
    ''' </summary>
    Public Const PurchOrdLabTestPrintFormat As String = "PURCH_ORD_LAB_TEST_PRINT_FORMAT"
    ''' <summary>
    ''' The two put-away members are cased differently, PutAway and Putaway, but both values start
    ''' with PUT_AWAY_.
    ''' </summary>
    Public Const PutAwayPrintFormat As String = "PUT_AWAY_PRINT_FORMAT"
    Public Const PutawayStatus As String = "PUT_AWAY_STATUS"
    ''' <summary>
    ''' The QA_ keys join some words, such as ANSWERTYPE and REFERENCETYPE, and split others, such
    ''' as PROPERTY_CATEGORY_GROUP. Copy the exact form when reading them.
    ''' </summary>
    Public Const QA_AnswerType As String = "QA_ANSWERTYPE"
    Public Const QA_NutritionalInfoPrintFormat As String = "QA_NUTRITIONAL_INFO_PRINT_FORMAT"
    Public Const QA_PropertyCategoryGroup As String = "QA_PROPERTY_CATEGORY_GROUP"
    Public Const QA_PropertyValuesPrintFormat As String = "QA_PROPERTY_VALUES_PRINT_FORMAT"
    Public Const QA_ReferenceType As String = "QA_REFERENCETYPE"
    ''' <summary>
    ''' The stored key names odometer readings, which the member name does not mention.
    ''' </summary>
    Public Const ReadingType As String = "ODOMETER_READ_TYPE"
    ''' <summary>
    ''' These two reconciliation keys start with RECONCILIATION_, apart from
    ''' BANK_RECONCILIATION_STATUS.
    ''' </summary>
    Public Const ReconciliationExtraStatus As String = "RECONCILIATION_EXTRA_STATUS"
    Public Const ReconciliationExtraType As String = "RECONCILIATION_EXTRA_TYPE"
    Public Const RecordLockType As String = "RECORD_LOCK_TYPE"
    ''' <summary>
    ''' REFERENCE_TYPE is one of many reference type keys, and they are spelled in at least four
    ''' ways: _REFERENCE_TYPE, _REFERENCETYPE, _REF_TYPE and TASKREFERENCETYPE. Match each stored
    ''' form exactly.
    ''' </summary>
    Public Const ReferenceTable As String = "REFERENCE_TABLE"
    Public Const ReferenceType As String = "REFERENCE_TYPE"
    Public Const RemittanceAdvice As String = "REMITTANCE_ADVICE"
    Public Const RemittanceExportFormat As String = "REMITTANCE_EXPORT_FORMAT"
    Public Const RepairsItemStatus As String = "REPAIRS_ITEM_STATUS"
    Public Const RepairsJobPriority As String = "REPAIRS_JOB_PRIORITY"
    Public Const RepairsJobStatus As String = "REPAIRS_JOB_STATUS"
    Public Const RepairsJobType As String = "REPAIRS_JOB_TYPE"
    Public Const RepairsMiscType As String = "REPAIRS_MISC_TYPE"
    Public Const RepairsServiceCodes As String = "REPAIRS_SERVICE_CODES"
    Public Const RepairsTaskType As String = "REPAIRS_TASK_TYPE"
    Public Const ReplenishmentMethod As String = "REPLENISHMENT_METHOD"
    ''' <summary>
    ''' REPRINT is joined in both keys, although the member names capitalise Print.
    ''' </summary>
    Public Const RePrintAuthorityDocument As String = "REPRINT_AUTHORITY_DOCUMENT"
    Public Const RePrintReason As String = "REPRINT_REASON"
    Public Const RequiredFields As String = "REQUIRED_FIELDS"
    ''' <summary>
    ''' After RMS_, every key joins its remaining words, as in ACTIONCODE and CURRENTSTATUS, even
    ''' where the member name capitalises each word.
    ''' </summary>
    Public Const RMS_ActionCode As String = "RMS_ACTIONCODE"
    Public Const RMS_ActiveStatus As String = "RMS_ACTIVESTATUS"
    Public Const RMS_CarriageType As String = "RMS_CARRIAGETYPE"
    Public Const RMS_Category As String = "RMS_CATEGORY"
    Public Const RMS_ContentType As String = "RMS_CONTENTTYPE"
    Public Const RMS_CurrentStatus As String = "RMS_CURRENTSTATUS"
    Public Const RMS_Disposal As String = "RMS_DISPOSAL"
    Public Const RMS_Project As String = "RMS_PROJECT"
    Public Const RMS_RecordType As String = "RMS_RECORDTYPE"
    Public Const RMS_ResStatus As String = "RMS_RESSTATUS"
    Public Const RMS_TabCode As String = "RMS_TABCODE"
    ''' <summary>
    ''' The direction lists are separate keys: ROUNDING_DIRECTION, ARROW_DIRECTION and
    ''' SYNC_DIRECTION.
    ''' </summary>
    Public Const RoundingDirection As String = "ROUNDING_DIRECTION"
    Public Const RouteCodeLineType As String = "ROUTE_CODE_LINE_TYPE"
    Public Const RoutingOperationType As String = "ROUTING_OPERATION_TYPE"
    Public Const RoutingTime As String = "ROUTING_TIME"
    ''' <summary>
    ''' The member casing RunSheet differs from the Runsheet members around it. Identifiers are not
    ''' case-sensitive, and all of these keys use RUNSHEET.
    ''' </summary>
    Public Const RunSheetDateFields As String = "RUNSHEET_DATE_NAMES"
    Public Const RunsheetIdleReason As String = "RUNSHEET_IDLE_REASON"
    Public Const RunsheetLoadType As String = "RUNSHEET_LOAD_TYPE"
    Public Const RunsheetReturnReason As String = "RUNSHEET_RETURN_REASON"
    Public Const RunsheetShift As String = "RUNSHEET_SHIFT"
    ''' <summary>
    ''' The stored key uses the RS_ prefix, not RUNSHEET_.
    ''' </summary>
    Public Const RunsheetStandardKMType As String = "RS_STANDARD_KM_TYPE"
    Public Const RunsheetStatus As String = "RUNSHEET_STATUS"
    Public Const SalesArea As String = "SALES_AREA"
    Public Const SalesBulkPickSlip As String = "SALES_BULK_PICK_SLIP"
    Public Const SalesByAreaPrintFormat As String = "SALES_BY_AREA_PRINT_FORMAT"
    Public Const SalesByProductPrintFormat As String = "SALES_BY_PRODUCT_PRINT_FORMAT"
    ''' <summary>
    ''' The stored key spells PRODUCT, which differs from the member name, so a search for the name
    ''' will not find the data.
    ''' </summary>
    Public Const SalesByProudctYearPrintingFormat As String = "SALES_BY_PRODUCT_YEAR_PRINTING_FORMAT"
    ''' <summary>
    ''' LYTY is kept as written in both the member name and the key.
    ''' </summary>
    Public Const SalesBySalesmanLYTYPrintFormat As String = "SALES_BY_SALESMAN_LYTY_PRINT_FORMAT"
    Public Const SalesBySalesmanPrintFormat As String = "SALES_BY_SALESMAN_PRINT_FORMAT"
    Public Const SalesCreditReason As String = "SALES_CREDIT_REASON"
    Public Const SalesCreditScope As String = "SALES_CREDIT_SCOPE"
    Public Const SalesCreditStatus As String = "SALES_CREDIT_STATUS"
    Public Const SalesDistMethod As String = "SALES_DIST_METHOD"
    ''' <summary>
    ''' EXPEC appears as written in both the member name and the key.
    ''' </summary>
    Public Const SalesExpecPrintFormat As String = "SALES_EXPEC_PRINT_FORMAT"
    Public Const SalesExtraCharges As String = "SALES_EXTRA_CHARGES"
    ''' <summary>
    ''' This key drops the BY that the purchase forecast key keeps, so a search for FORECAST_BY
    ''' misses it.
    ''' </summary>
    Public Const SalesForecastByCustomerPrintFormat As String = "SALES_FORECAST_CUSTOMER_PRINT_FORMAT"
    Public Const SalesGroup As String = "SALES_GROUP"
    ''' <summary>
    ''' SALESMAN is one word here and inside the SALES_BY_SALESMAN keys.
    ''' </summary>
    Public Const SalesMan As String = "SALESMAN"
    ''' <summary>
    ''' Sales order keys are stored under SALES_ORD_, SALES_ORDER_ and SO_. No single prefix finds
    ''' them all.
    ''' </summary>
    Public Const SalesOrderDelDcktPrinter As String = "SALES_ORD_DEL_PRINTER"
    Public Const SalesOrderDespatchCopies As String = "SO_DESPATCH_COPIES"
    Public Const SalesOrderFinStatus As String = "SALES_ORDER_FINANCIAL_STATUS"
    Public Const SalesOrderInvoiceCopies As String = "SO_INVOICE_COPIES"
    ''' <summary>
    ''' INVOICEDATE is joined in the key.
    ''' </summary>
    Public Const SalesOrderInvoiceDateDefault As String = "SO_INVOICEDATE_DEFAULT"
    ''' <summary>
    ''' This key is the leading text of the printer key on the next line. A prefix match on
    ''' SALES_ORD_INVOICE_PRINT returns both lists, so callers must compare the whole key.
    ''' </summary>
    Public Const SalesOrderInvoicePrint As String = "SALES_ORD_INVOICE_PRINT"
    Public Const SalesOrderInvoicePrinter As String = "SALES_ORD_INVOICE_PRINTER"
    ''' <summary>
    ''' The stored key drops ING and SLIP, so it reads SALES_ORDER_PICK_PRINTER.
    ''' </summary>
    Public Const SalesOrderPickingSlipPrinter As String = "SALES_ORDER_PICK_PRINTER"
    ''' <summary>
    ''' The stored key has no ORDER part, so it is found under SALES_PICK_SLIP, not with the other
    ''' sales order keys.
    ''' </summary>
    Public Const SalesOrderPickSlip As String = "SALES_PICK_SLIP"
    ''' <summary>
    ''' Three distinct print format lists for sales orders. This one and the pro forma one use
    ''' SALES_ORD_, and SalesOrderPrintingFormat uses SALES_ORDER_. Each must be read under its own
    ''' key.
    ''' </summary>
    Public Const SalesorderPrintFormat As String = "SALES_ORD_PRINT_FORMAT"
    Public Const SalesOrderPrintingFormat As String = "SALES_ORDER_PRINTING_FORMAT"
    Public Const SalesorderProFormaPrintFormat As String = "SALES_ORD_PRO_FORMA_PRINT_FORMAT"
    ''' <summary>
    ''' The stored key names the physical status. The financial status is a separate list under
    ''' SalesOrderFinStatus.
    ''' </summary>
    Public Const SalesOrderStatus As String = "SALES_ORDER_PHYSICAL_STATUS"
    Public Const SalesOrderType As String = "SALES_ORDER_TYPE"
    Public Const SalesPriceField As String = "SALES_PRICE_FIELD"
    Public Const SalesQuotePrintFormat As String = "SALES_QUOTE_PRINT_FORMAT"
    Public Const SalesReceiptPrinter As String = "SALES_RECEIPT_PRINTER"
    ''' <summary>
    ''' SCHEDULED_TASK_GROUP is unrelated in storage to the joined TASKSCHEDULE keys further down.
    ''' </summary>
    Public Const ScheduledTaskGroup As String = "SCHEDULED_TASK_GROUP"
    Public Const SearchCategory As String = "SEARCH_CATEGORY"
    Public Const SearchType As String = "SEARCH_TYPE"
    Public Const SecurityLevel As String = "SECURITY_LEVEL"
    Public Const SenderReceiverGroup As String = "SENDER_RECEIVER_GROUP"
    ''' <summary>
    ''' The stored key carries an MF_ prefix that the member name lacks.
    ''' </summary>
    Public Const SendToCarrier_Detail = "MF_SENDTOCARRIER_DETAIL"
    Public Const ServiceChargeStatus As String = "SERVICE_CHARGE_STATUS"
    ''' <summary>
    ''' SERVICE_CODE is a separate list from SUBCONTRACTOR_SERVICE_CODE and the plural
    ''' REPAIRS_SERVICE_CODES, although all three contain the text SERVICE_CODE.
    ''' </summary>
    Public Const ServiceCode As String = "SERVICE_CODE"
    ''' <summary>
    ''' These three keys put SERVICE_CODE at the end of the value, so a search for SERVICE_CODE_ as
    ''' a prefix misses them.
    ''' </summary>
    Public Const ServiceCodeClosingBalance As String = "CLOSING_BALANCE_SERVICE_CODE"
    Public Const ServiceCodeNormalHire As String = "NORMAL_HIRE_SERVICE_CODE"
    Public Const ServiceCodeOpeningBalance As String = "OPENING_BALANCE_SERVICE_CODE"
    Public Const ServiceCodeType As String = "SERVICE_CODE_TYPE"
    Public Const ServiceCreditReason As String = "SERVICE_CREDIT_REASON"
    Public Const ServiceCreditScope As String = "SERVICE_CREDIT_SCOPE"
    Public Const ServiceCreditStatus As String = "SERVICE_CREDIT_STATUS"
    Public Const ServiceJobPrintingFormat As String = "SERVICE_JOB_PRINTINGFORMAT"
    ''' <summary>
    ''' Units of measure appear under SERVING_SIZE_UOM, UOM_TYPE and UNIT_OF_MEASURE. A search for
    ''' UOM misses UNIT_OF_MEASURE.
    ''' </summary>
    Public Const ServingSizeUOM As String = "SERVING_SIZE_UOM"
    ''' <summary>
    ''' The signature component pair follows the same in-use and modules shape as the pricing pair.
    ''' </summary>
    Public Const SignatureComponentInUse As String = "SIGNATURE_COMPONENT_IN_USE"
    Public Const SignatureComponentModules As String = "SIGNATURE_COMPONENT_MODULES"
    Public Const SMSSetup As String = "SMS_SETUP"
    Public Const State As String = "STATE"
    ''' <summary>
    ''' STOCK_ with an underscore misses STOCKREGRADE_REASON and the STOCKTAKE_ keys, which join
    ''' their words.
    ''' </summary>
    Public Const StockAdjustReason As String = "STOCK_ADJUST_REASON"
    Public Const StockDistributionDocType As String = "STOCK_DISTRIBUTION_DOC_TYPE"
    Public Const StockForecastPrintFormat As String = "STOCK_FORECAST_PRINT_FORMAT"
    Public Const StockMovementManifest As String = "STOCK_MOVEMENT_MANIFEST"
    Public Const StockMovementPrintFormat As String = "STOCK_MOVEMENT_PRINT_FORMAT"
    Public Const StockMovementStatus As String = "STOCK_MOVEMENT_STATUS"
    Public Const StockMovementTransferCopies As String = "STOCK_MOVEMENT_TRANSFER_COPIES"
    ''' <summary>
    ''' The stock order and stock return date name keys follow the DATE_NAMES form.
    ''' </summary>
    Public Const StockOrderDateNames As String = "STOCK_ORDER_DATE_NAMES"
    Public Const StockOrderExceptionType As String = "STOCK_ORDER_EXCEPTION_TYPE"
    Public Const StockOrderFinStatus As String = "STOCK_ORDER_FIN_STATUS"
    Public Const StockOrderPrintFormat As String = "STOCK_ORDER_PRINT_FORMAT"
    Public Const StockOrderStatus As String = "STOCK_ORDER_STATUS"
    Public Const StockRegradeReason As String = "STOCKREGRADE_REASON"
    Public Const StockReplenishStatus As String = "STOCK_REPLENISH_STATUS"
    Public Const StockReturnDateNames As String = "STOCK_RETURN_DATE_NAMES"
    Public Const StockStatusPrintFormat As String = "STOCK_STATUS_PRINT_FORMAT"
    Public Const StocktakeCountArea As String = "STOCKTAKE_COUNT_AREA"
    Public Const StocktakeCountSheet As String = "STOCKTAKE_COUNT_SHEET"
    Public Const StocktakeCountStatus As String = "STOCKTAKE_COUNT_STATUS"
    Public Const StocktakeCycleCountCategory As String = "STOCKTAKE_CYCLE_COUNT_CATEGORY"
    Public Const StocktakeStatus As String = "STOCKTAKE_STATUS"
    Public Const StockTransactionType As String = "STOCK_TRANSACTION_TYPE"
    ''' <summary>
    ''' STORAGE_CALC_TYPE is separate from WMS_STORAGECALC_METHOD, which joins STORAGECALC. A search
    ''' for STORAGE_CALC finds only this one.
    ''' </summary>
    Public Const StorageCalcType As String = "STORAGE_CALC_TYPE"
    ''' <summary>
    ''' The stored key is plural, while the member name is singular.
    ''' </summary>
    Public Const SubcontractorChargeAccount As String = "SUBCONTRACTOR_CHARGE_ACCOUNTS"
    ''' <summary>
    ''' The stored key uses the SUBCON_ abbreviation, unlike the other SUBCONTRACTOR_ keys.
    ''' </summary>
    Public Const SubcontractorCostCalculationMethod As String = "SUBCON_COST_CALC_METHOD"
    Public Const SubcontractorExportFormat As String = "SUBCONTRACTOR_EXPORT_FORMAT"
    Public Const SubcontractorMerchantLocation As String = "SUBCONTRACTOR_MERCHANT_LOCATION"
    Public Const SubcontractorPaymentGLDistribution As String = "SUBCONTRACTOR_PAYMENT_GL_DISTRIBUTION"
    Public Const SubcontractorPaymentStatus As String = "SUBCONTRACTOR_PAYMENT_STATUS"
    Public Const SubcontractorServiceCode As String = "SUBCONTRACTOR_SERVICE_CODE"
    Public Const SubcontractorWorkingType As String = "SUBCONTRACTOR_WORKING_TYPE"
    Public Const SummaryType As String = "SUMMARY_TYPE"
    Public Const SupplierDealsPrintFormat As String = "SUPPLIER_DEALS_PRINT_FORMAT"
    Public Const SupportCategory As String = "SUPPORT_CATEGORY"
    Public Const SupportClass As String = "SUPPORT_CLASS"
    Public Const SupportCode As String = "SUPPORT_CODE"
    ''' <summary>
    ''' The member names here are singular DateName, but the values end in DATE_NAMES like the other
    ''' date lists.
    ''' </summary>
    Public Const SupportDateName As String = "SUPPORT_DATE_NAMES"
    Public Const SupportFinStatus As String = "SUPPORT_FIN_STATUS"
    Public Const SupportImageLocation As String = "SUPPORT_IMAGE_LOCATION"
    Public Const SupportLocation As String = "SUPPORT_LOCATION"
    ''' <summary>
    ''' The key shortens PREFERRED to PREF.
    ''' </summary>
    Public Const SupportPreferredCharge As String = "SUPPORT_PREF_CHARGE"
    Public Const SupportPriority As String = "SUPPORT_PRIORITY"
    Public Const SupportProgressionStatus As String = "SUPPORT_PROGRESSION_STATUS"
    Public Const SupportStatus As String = "SUPPORT_STATUS"
    Public Const SupportTaskCode As String = "SUPPORT_TASK_CODE"
    Public Const SupportTaskDateName As String = "SUPPORT_TASK_DATE_NAMES"
    Public Const SupportTaskLinks As String = "SUPPORT_TASK_LINKS"
    ''' <summary>
    ''' The stored key has no SUPPORT prefix, so a search for SUPPORT_ in the data misses it.
    ''' </summary>
    Public Const SupportTaskProgressStatus As String = "TASK_PROGRESSION_STATUS"
    Public Const SupportTaskStatus As String = "SUPPORT_TASK_STATUS"
    Public Const SupportTaskType As String = "SUPPORT_TASK_TYPE"
    Public Const SuppProdApprovalStatus As String = "SUPP_PROD_APPROVAL_STATUS"
    ''' <summary>
    ''' These two are declared without an As clause. SYNCCONFIG is joined, so a prefix match on
    ''' SYNC_ returns SYNC_DIRECTION and SYNC_REFERENCETYPE but not these.
    ''' </summary>
    Public Const SyncConfigProcessHost = "SYNCCONFIG_PROCESS_HOST"
    Public Const SyncConfigRunModes = "SYNCCONFIG_RUN_MODES"
    Public Const SyncDirection As String = "SYNC_DIRECTION"
    Public Const SyncReferenceType As String = "SYNC_REFERENCETYPE"
    Public Const SystemNotesStatus As String = "SYSTEM_NOTES_STATUS"
    Public Const SystemNotesType As String = "SYSTEM_NOTES_TYPE"
    ''' <summary>
    ''' The stored key uses the SYS_ abbreviation. TMSSystemPreferences is a separate list.
    ''' </summary>
    Public Const SystemPreferences As String = "SYS_PREFERENCES"
    Public Const SystemPrinter As String = "SYSTEM_PRINTER"
    Public Const SystemType As String = "SYSTEM_TYPE"
    ''' <summary>
    ''' Most task keys join their words, as in TASKACTION, TASKPROCESS and TASKSCHEDULE.
    ''' TASK_COLUMNMAPPING alone has an underscore after TASK. A prefix search on TASK_ finds only
    ''' that one and the support task progression key.
    ''' </summary>
    Public Const TaskActionStatus As String = "TASKACTION_STATUS"
    Public Const TaskActionType As String = "TASKACTION_TYPE"
    Public Const TaskColumnMapping As String = "TASK_COLUMNMAPPING"
    Public Const TaskPrevFollMonth As String = "TASKPREVFOLLMONTH"
    Public Const TaskProcess_Status As String = "TASKPROCESS_STATUS"
    Public Const TaskProcess_Type As String = "TASKPROCESS_TYPE"
    Public Const TaskReferenceType As String = "TASKREFERENCETYPE"
    ''' <summary>
    ''' TASKSCHEDULE is the leading text of TASKSCHEDULECONFIG and TASKSCHEDULETYPE. A prefix match
    ''' returns three lists, so lookups must compare the whole key.
    ''' </summary>
    Public Const TaskSchedule As String = "TASKSCHEDULE"
    Public Const TaskSchedule_Config As String = "TASKSCHEDULECONFIG"
    Public Const TaskSchedule_Type As String = "TASKSCHEDULETYPE"
    Public Const TaskWeekend_Type As String = "TASKWEEKENDTYPE"
    ''' <summary>
    ''' TAX is the leading text of TAXCATEGORY and TAX_TYPE. A prefix match on TAX returns all
    ''' three, while the withholding tax keys start with WTAX and are not included.
    ''' </summary>
    Public Const Tax As String = "TAX"
    Public Const TaxCategory As String = "TAXCATEGORY"
    Public Const TaxType As String = "TAX_TYPE"
    Public Const Telephone As String = "TELEPHONE_TYPE"
    Public Const TemperatureZone As String = "TEMPERATURE_ZONE"
    Public Const TemplateGroup As String = "TEMPLATE_GROUP"
    Public Const TenderType As String = "TENDER_TYPE"
    Public Const TermsAndConditions As String = "TERMS_AND_CONDITIONS"
    Public Const TextAlignment As String = "TEXT_ALIGNMENT"
    Public Const TextToPDFPrintFormat As String = "TEXT_TO_PDF_PRINT_FORMAT"
    Public Const ThirdPartyCarrier As String = "THIRD_PARTY_CARRIER"
    Public Const ThirdPartyDriver As String = "THIRD_PARTY_DRIVER"
    Public Const TimeCardDetail As String = "TIME_CARD_DETAIL"
    Public Const TimesheetReference As String = "TIMESHEET_REFERENCE"
    Public Const TimesheetTask As String = "TIMESHEET_TASK"
    ''' <summary>
    ''' TMS_ keys are separate from similarly named lists elsewhere. TMS_EXTRA_CHARGES is apart from
    ''' SALES_, INVOICE_ and WMS_ extra charges, and TMS_SYSTEM_PREFERENCES is apart from
    ''' SYS_PREFERENCES.
    ''' </summary>
    Public Const TMSExtraCharges As String = "TMS_EXTRA_CHARGES"
    ''' <summary>
    ''' The stored key is shortened to PRINT_SQL.
    ''' </summary>
    Public Const TMSPricingPrintAndSQLFormat As String = "TMS_PRICING_PRINT_SQL"
    Public Const TMSSystemPreferences As String = "TMS_SYSTEM_PREFERENCES"
    ''' <summary>
    ''' The member name is written in upper case with an underscore, matching its value exactly.
    ''' </summary>
    Public Const TOP_ROWS As String = "TOP_ROWS"
    Public Const TraceableWhen As String = "TRACEABLE_WHEN"
    Public Const TrackingLocation As String = "TRACKING_LOCATION"
    ''' <summary>
    ''' TRACKING_STATUS is also the tail of CONTAINER_TRACKING_STATUS. An exact comparison keeps the
    ''' two lists apart.
    ''' </summary>
    Public Const TrackingStatus As String = "TRACKING_STATUS"
    Public Const TradingTerms As String = "TRADING_TERMS"
    Public Const Translations As String = "TRANSLATIONS"
    Public Const TransportBookingService As String = "TRANSPORT_BOOKING_SERVICE"
    Public Const TransportMode As String = "TRANSPORT_MODE"
    Public Const TriggerReferenceType As String = "TRIGGER_REFERENCE_TYPE"
    Public Const TripPlanBreakType As String = "TRIP_PLAN_BREAK_TYPE"
    Public Const TripPlanMessage As String = "TRIP_PLAN_MESSAGE"
    Public Const TripPlanPrintFormat As String = "TRIP_PLAN_PRINT_FORMAT"
    Public Const TripPlanStatus As String = "TRIP_PLAN_STATUS"
    ''' <summary>
    ''' TRUEFALSE and YESNO both join their words. Neither contains an underscore.
    ''' </summary>
    Public Const TrueFalse As String = "TRUEFALSE"
    ''' <summary>
    ''' The repair keys join TYREREPAIR, so a prefix match on TYRE_ finds the other tyre lists but
    ''' not these two.
    ''' </summary>
    Public Const TyreManufacturer As String = "TYRE_MANUFACTURER"
    Public Const TyreMiscNotes As String = "TYRE_MISC_NOTES"
    Public Const TyrePosDesc As String = "TYRE_POS_DESC"
    Public Const TyreRepairStatus As String = "TYREREPAIR_STATUS"
    Public Const TyreRepairType As String = "TYREREPAIR_TYPE"
    Public Const TyreRetireReason As String = "TYRE_RETIRE_REASON"
    Public Const UnavailableReason As String = "UNAVAILABLE_REASON"
    Public Const UniqueFieldWarnings As String = "UNIQUE_FIELD_WARNINGS"
    Public Const UniqueNumberPlaceHolder As String = "UNIQUE_NUMBER_PLACE_HOLDER"
    Public Const UnitOfMeasure As String = "UNIT_OF_MEASURE"
    Public Const UOMType As String = "UOM_TYPE"
    ''' <summary>
    ''' URL is a separate key from WEB_HELP_URL. A substring search for URL returns both.
    ''' </summary>
    Public Const URL As String = "URL"
    Public Const UserDefinedFields As String = "USER_DEFINED_FIELDS"
    ''' <summary>
    ''' The reference type key shortens REFERENCE to REF, while the log type key beside it has no
    ''' such part.
    ''' </summary>
    Public Const UserUpdateLogReferenceType As String = "USER_UPDATE_LOG_REF_TYPE"
    Public Const UserUpdateLogType As String = "USER_UPDATE_LOG_TYPE"
    Public Const VehicleMake As String = "VEHICLE_MAKE"
    Public Const VehicleModel As String = "VEHICLE_MODEL"
    Public Const VehicleStatus As String = "VEHICLE_STATUS"
    Public Const VehicleTypeCategory As String = "VEHICLE_TYPE_CATEGORY"
    ''' <summary>
    ''' VOUCHERTYPE joins its words, unlike most TYPE keys here.
    ''' </summary>
    Public Const VoucherType As String = "VOUCHERTYPE"
    Public Const WebAPIAccess As String = "WEB_API_ACCESS"
    Public Const WebConsignmentField As String = "WEB_CONSIGNMENT_FIELD"
    Public Const WebConsignmentNote As String = "WEB_CONSIGNMENT_NOTE"
    Public Const WhereUsedPrintingFormat As String = "WHERE_USED_PRINTING_FORMAT"
    ''' <summary>
    ''' The stored key is WTAX alone. The related withholding tax keys below are WTAX_ followed by a
    ''' suffix.
    ''' </summary>
    Public Const Withholding_Tax As String = "WTAX"
    Public Const WithholdingTaxCopyNames As String = "WTAX_COPYNAMES"
    Public Const WithholdingTaxFormat As String = "WTAX_FORMAT"
    Public Const WithholdingTaxPayerType As String = "WTAX_PAYERTYPE"
    Public Const WithholdingTaxPNDPrintFormat As String = "WTAX_PNDPRINTFORMAT"
    Public Const WithholdingTaxPNDType As String = "WTAX_PNDTYPE"
    Public Const WithholdingTaxPrintFormat As String = "WTAX_PRINTFORMAT"
    Public Const WithholdingTaxType As String = "WTAX_TYPE"
    ''' <summary>
    ''' The WMS_ keys join some words, as in EXTRACHARGES and STORAGECALC. A search for
    ''' EXTRA_CHARGES finds the sales, invoice and TMS lists but not this one.
    ''' </summary>
    Public Const WMS_BinLocationType As String = "WMS_BIN_LOCATION_TYPE"
    Public Const WMS_DocumentType As String = "WMS_DOCUMENT_TYPE"
    Public Const WMS_ExtraCharges As String = "WMS_EXTRACHARGES"
    Public Const WMS_InvoicePrintFormat As String = "WMS_INVOICE_PRINT_FORMAT"
    Public Const WMS_StorageCalcMethod As String = "WMS_STORAGECALC_METHOD"
    Public Const WorkDiaryStatus As String = "WORK_DIARY_STATUS"
    ''' <summary>
    ''' YESNO is a single joined word, like TRUEFALSE.
    ''' </summary>
    Public Const YesNo As String = "YESNO"
    ''' <summary>
    ''' The stored key names a grid font option, not print font info, so search the data by the
    ''' value.
    ''' </summary>
    Public Const XtraPrintFontInfo As String = "XTRA_GRID_FONT_OPTION"
    ''' <summary>
    ''' This key sits after the X member although it starts with W. Its value is distinct from URL,
    ''' which is a separate list.
    ''' </summary>
    Public Const WebHelpUrl As String = "WEB_HELP_URL"
End Class
