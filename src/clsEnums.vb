''' <summary>
''' Every member has an explicit value, so members can be moved or added without shifting the
''' others. No member has the value 80; DataMapXSD (79) is followed by
''' Consignment_InTransit_Email_Task (81).
''' </summary>
Public Enum eTaskType
	Undefined = 0
	BrirelorChassisImport = 1
	BrirelorChassisUpdate = 2
	BrirelorProductImport = 3
	BrirelorProductCostImport = 4
	BrirelorProductPriceImport = 5
	BrirelorProductSOHImport = 6
	BrirelorSalesOrders = 7
	BrirelorWarrantyClaims = 8
	BrirelorWebInvoices = 9
	StandingJournal = 10
	CRMReminders = 11
	ULDInvoices = 12
	ICSTomTom = 13
	ICSEDI = 14
	ICSEDITDX = 15
	ICSEDICompData = 16
	BrirelorBOMImport = 17
	CPAK = 18
	BrirelorJobImport = 19
	WMSCustomerOrderImport = 20
	SendManifests = 21
	ICSStockMovement = 22
	SupportNoteReminder = 23
    ICSJobComplete = 24
    ICSEDIMapConsignemnts = 25
	ICSSalesOrders = 26
    ICSSalesOrderMap = 27
    ICSToSalesLink = 28
    ICSTransportExport = 29
	ICSStockOrders = 30
	ICSStockOrderMap = 31
	ICS_BarcodeListingExport2Email = 32
	ICSStockOrderResponse = 33
	ICSCustomerOrderMap = 34
	ICSCustomerOrderResponse = 35
	ICSBarcodeListingExport = 36
	FuelDeliveryImport = 37
	DataWizardReport = 38
	DataWizardForm = 39
	ICSDocumentStorage = 40
	ICS_IssuesOverdueEmailing = 41
	WMSImportProduct = 42
	WMSExportStockComparison = 43
	WMSExportStockMovement = 44
	Send_CO_ImportExceptions = 45
	ICSForecastingAverageDailyUseage = 46
	ICSSalesOrderASN = 47
	ICSForecastingLowStockDate = 48
	ICSSalesPalletExport = 49
	POD2ICS = 50
	ICSSmartour = 51
	WMSImportProductPrice = 52
	WMSImportStockAdjustments = 53
	WMSExportStockTransactions = 54
    PickupNotifications = 55
    AutoManifest = 56
	EndTaskScheduler = 57
	SubcontractorExport = 58
	HousekeepingSQLTask = 59
    PurchaseImportFromWEB = 60
    CountCycleCategoryUpdate = 61
    CycleCountGenerate = 62
    ContractorGPSAppTask = 63
	CustOrderToStockOrder = 64
    TMSDeliveryImport = 65
    WMSImportStockMovement = 66
    SOHExport = 67
    ICSDataTransfer = 68
    CustomerOrderExport = 69
	PauseTaskScheduler = 70
    AutoCompleteLocalManifests = 71
    DataMap = 72
	SalesOrderExportToCustOrder = 73
	PurchaseOrderExportToStockOrder = 74
	PurchaseOrderReceiptRequest = 75
	SalesOrderDespatchRequest = 76
    TaskSchedulerHeartBeat = 77
    MakeProductsInactive = 78
    DataMapXSD = 79
    Consignment_InTransit_Email_Task = 81
    ICSCustomerOrderChangeLog = 82
    AuditLog_ManifestLine = 83
    ICSConsignmentChangeLog = 84
	CreditorInvoiceImport = 85
	CreditorExport = 86
	CreditorInvoicePaymentExport = 87
	StorageCharges = 88
	ConsignmentStartResponse = 89
    ConsignmentDeliveredResponse = 90
    PurchaseOrderReCalc = 91
    ExampleImportTask = 92
    ImportExchangeRates = 93
    ManifestExport = 94

End Enum

Public Enum eTaskWeekendType
	RunAsNormal = 0
	RunBefore = 1
	RunAfter = 2
	RunOnClosestWeekDay = 3
	RunOnWeekDayInMonth = 4
	''' <summary>
	''' DoNotRun sits apart at 99, outside the 0 to 4 run of scheduling choices, so the values are
	''' not a contiguous range.
	''' </summary>
	DoNotRun = 99

	Undefined = -1
End Enum

Public Enum eThaiTaxCategory
	VAT = 1
	WT = 2

End Enum

Public Enum eThaiTaxStatus
	''' <summary>
	''' The negative values sit below Normal, which is 0 and so the default for an unset variable of
	''' this type.
	''' </summary>
	Reversed = -2
	Cancelled = -1
	Normal = 0
	Exempt = 1
	Replaced = 2
	Replacement = 3

End Enum

Public Enum eTillTransactionType
	''' <summary>
	''' No member is 0, so a variable of this type that was never assigned holds a value with no
	''' name.
	''' </summary>
	Register = 1
	Adjustment = 2
	Balance = 3
	Invoice = 4
	CreditNote = 5
	CashReceipt = 6
	PettyCash = 7
	Unregister = 8
	BankCash = 9
End Enum

Public Enum eTill_ProcessMode
	Balance = 1
	Adjust_Add = 2
	Adjust_Remove = 3
End Enum

Public Enum eTimeCardAutoMethod
	Undefined = 0
	StandardRate = 1
	BatchCompletionTimes = 2
End Enum

Public Enum eTimeCardDetailType
	Unknown = 0
	TouchScreen = 1
End Enum

Public Enum eTraceableWhen
	InOnly = 1
	OutOnly = 2
	InAndOut = 3
	Despatch = 4
	MobileScanIn = 5
	MobileScanOut = 6
End Enum

Public Enum eTransactionCodeType
	''' <summary>
	''' The values are not contiguous (13, then 50 to 57). Convert by numeric value, never by
	''' position in the list.
	''' </summary>
	Externally_Initiated_Debit_Item = 13
	Externally_Initiated_Credit_Item_With_Exception = 50
	Australian_Government_Security_Interest = 51
	Family_Allowance = 52
	Pay = 53
	Pension = 54
	Allotment = 55
	Divident = 56
	Debenture_Note_Interest = 57
End Enum

Public Enum eTreeDisplayOptions
	ShowCode = 0
	ShowDesc = 1
	ShowBoth = 2
End Enum

Public Enum eTripPlanBreakType
	JourneyStart = 1
	Rest = 2
	NightRest = 3
	Destination = 4
	StationaryRest = 5
	RestDay = 6
End Enum

Public Enum eTripPlanStatus
	''' <summary>
	''' No member is 0, so an unassigned trip plan status matches no name.
	''' </summary>
	Cancelled = -1
	Proposed = 1
	InTransit = 2
	Completed = 3
	Finalised = 4
End Enum

Public Enum eTyreMovementType
	TyreOn = 1
	TyreOff = 2
	TyreInspection = 3
End Enum

Public Enum eTyreRepairStatus
	Entered = 1
	Repaired = 2
	Completed = 3
	Cancelled = 9
End Enum

Public Enum eTyreRepairType
	Retread = 1
	Patch = 2
	Other = 3
End Enum

Public Enum eUOMType
	Unknown = 0
	Pallet = 1
	Kilogram = 2
	Litres = 3
	Cubic = 4
	Gram = 5
	Milligram = 6
	KiloJoule = 7
	Metres = 8
	SquareMetres = 9
	PalletSpaces = 10
	HalfPallet = 11
	Line = 12
	Count = 13
	Kilolitres = 14
	Tonne = 15
End Enum

Public Enum eUniqueFieldWarningFieldToCheck
	CustomerOrder_Reference = 0
	CustomerOrder_CustomerReference = 1
	StockOrder_Reference = 2
	StockOrder_CustomerReference = 3
	StockOrder_DeliveryDocketNumber = 4
	Consignment_ConsignmentReference = 5
	Consignment_CustomerReference = 6
	Consignment_JobReference = 7
End Enum

Public Enum eUniqueFieldWarningReturnType
	NoWarning = 0
	Warning = 1
	WarnAndStop = 2
	MandatoryCheckFailed = 3
End Enum

Public Enum eUpdateDocumentType
	ProductCost = 1
	WorkCentre = 2
	Product = 3
	Procedure = 4
	Formula = 5
End Enum

Public Enum eUserUpdateReferenceType
	Undefined = 0
	''' <summary>
	''' Values come in blocks of ten per area, with the header at the block base and its line at
	''' base plus one, for example FML_QC_IntervalHeader 20 and FML_QC_IntervalLine 21.
	''' </summary>
	FML_QA_AnswersHeader = 10
	FML_QA_AnswersLine = 11
	FML_QC_IntervalHeader = 20
	FML_QC_IntervalLine = 21
	FML_QA_PositiveReleaseHeader = 30
	TMS_QA_AnswersHeader = 40
	TMS_QA_AnswersLine = 41
	FML_QC_IntervalCheckpoint = 22
	ADT_QA_AnswersLine = 51
End Enum

Public Enum eUserUpdateType
	Undefined = 0
	Created = 5
	UpdateSaved = 10
	SupervisorSaved = 20
	SecondSuperVerification = 30
	SignatureImage = 50
End Enum

Public Enum eVoucherTxnType
	Created = 1
	Activated = 2
	Payment = 3
	Changed = 4
	Deactivated = 5
	Cancelled = 6
	Expired = 7
End Enum

Public Enum eWMS_DocumentType
	CustomerOrder = 1
	StockReceipt = 2
	ServiceCharge = 3
	ServiceCredit = 4
End Enum

Public Enum eWTPayerType
	WithheldAtSource = 1
	PayEveryTime = 2
	PayOneTime = 3
	Other = 4
End Enum

Public Enum eWTReferenceType
	Debtor_CashReceipt = 1
	Creditor_Payment = 2
	Prompt_Payment = 3
End Enum

Public Enum eWTTaxType
	''' <summary>
	''' Values run 1 to 15 in order and do not follow the digits in the names, for example Line4b11
	''' = 5 and Line5 = 14.
	''' </summary>
	Line1 = 1
	Line2 = 2
	Line3 = 3
	Line4a = 4
	Line4b11 = 5
	Line4b12 = 6
	Line4b13 = 7
	Line4b14 = 8
	Line4b21 = 9
	Line4b22 = 10
	Line4b23 = 11
	Line4b24 = 12
	Line4b25 = 13
	Line5 = 14
	Line6 = 15
End Enum

Public Enum eWithholderType
	Personal = 1
	Company = 2
End Enum

Public Enum eWorkDiaryStatus
	Entered = 1
	Finalised = 2
End Enum

Public Enum e_AccountType
	BalanceSheet = 1
	ProfitAndLoss = 2
End Enum

Public Enum e_CashReceiptStatus
    Entered = 0
    Corrected = 1
    Correcting = 2
End Enum

Public Enum e_ConsignCreditScope
	Manual = 1
	Invoice = 2
	Consignment = 3
End Enum

Public Enum e_ConsignCreditStatus
	Entered = 1
	Priced = 2
	ReadyToInvoice = 3
	PreInvoice = 4
	Invoiced = 5
	Cancelled = 6
End Enum

Public Enum e_Creditor_Invoice_Type
    ManualInvoice = 0
    LocalSubcontractorInvoice = 1
    LinehaulSubcontractorInvoice = 2
    ''' <summary>
    ''' No member has the value 3.
    ''' </summary>
    CreditCardInvoice = 4
	ServiceInvoice = 5
End Enum

Public Enum e_DocumentAgeing
	''' <summary>
	''' None is 0 and so the default for an unset ageing value.
	''' </summary>
	None = 0
	TermsOnly = 1
	TermsThenEOM = 2
	EOMThenTerms = 3
End Enum

Public Enum e_DocumentStorage_DocType
	ThirdPartyInvoice = 1
End Enum

Public Enum e_DocumentStorage_RefType
	Product = 1
	SupplierProduct = 2
	Formula = 3
	MFG_BOM = 4
	MFG_JOB = 5
	MFG_Routing = 6
	QA_Scale = 7
	CRM_Notes = 8
	EQUIP = 9
	Debtor = 10
	Creditor = 11
	CreditorInvoice = 12
	ServiceJob = 13
	RMS_Record = 14
	Sales_Order = 15
	Debtor_Invoice = 16
	Issues = 17
	Customer_Order = 18
	Assets = 19
	Purchase_Order = 20
	Consignment = 21
End Enum

Public Enum e_ExtraCharge
	None = 0
	ConsignmentExtraCharge = 1
	ManualInvoiceExtraCharge = 2
End Enum

Public Enum e_LocationReferenceType
	Pickup = 1
	Destination = 2
	Warehouse_Depot = 3
	Manifest = 4
	OnForwarding = 5
	Entered = 6
	ContainerPickupPoint = 7
	ContainerReturnPoint = 8
End Enum

''' <summary>
''' Friend, so this enum is visible only inside this assembly.
''' </summary>
Friend Enum e_ManifestDateNames
	DateEntered = 0
	ActualStartDate = 1
	ActualFinishDate = 2
	EstimatedStartDate = 3
	EstimatedFinishDate = 4
End Enum

Public Enum e_ManifestJobType
	Line_Haul = 1
	Local = 2
End Enum

Public Enum e_ManifestQueueAction
	MakeInTransit = 1
	ProcessIntoDepot = 2
	ProcessOntoManfest = 3
	PartSavedIntoDepot = 4
	PartSavedOntoManifest = 5
    EmailAuditLogReport = 6
    ProcessDepotAuditScan = 7
	ProcessInboundScanning = 8
End Enum

Public Enum e_ManifestStatus
	''' <summary>
	''' Proposed is 0, so an unset status reads as Proposed. Runsheet (4) has a higher value than
	''' Completed (3).
	''' </summary>
	Cancelled = -1
	Proposed = 0
	InTransit = 1
	Arrived = 2
	Completed = 3
	Runsheet = 4
	Confirmed = 5
	Unloaded = 6
	Closed = 7
	ForReview = 8
End Enum

Public Enum e_ManifestType
	Pickup = 1
	Line_Haul = 2
	Delivery = 3
	ManifestActivity = 4
	PickupEmptyContainer = 5
	SupplyEmptyContainer = 6
	CollectEmptyContainer = 7
	ReturnEmptyContainer = 8
	BackLoad_Order_NB_Delivery = 9
	Return_ = 10
	TransferOut = 11
	TransferIn = 12
	Depot = 13
	GoodsIn = 14
End Enum

Public Enum e_RSLoading
	LoadAndUnload = 0
	PreLoaded = 1
	LoadOnly = 2
	Empty = 3
End Enum

Public Enum e_RSPaymentType
    KMTravelled = 1
    FlatRate = 2
    ''' <summary>
    ''' Both = 3 equals KMTravelled Or FlatRate, but the enum has no Flags attribute.
    ''' </summary>
    Both = 3
    None = 4
End Enum


Public Enum e_RunsheetStatus
	Cancelled = -1
	Entered = 1
	Completed = 2
	Invoiced = 3
	Imported = 4
End Enum

Public Enum e_ServiceChargeStatus
	''' <summary>
	''' These values match e_ServiceCreditStatus for 1 to 8 and e_ConsignCreditStatus for 1 to 6, so
	''' a numeric cast between them keeps the same name.
	''' </summary>
	Entered = 1
	Priced = 2
	ReadyToInvoice = 3
	PreInvoice = 4
	Invoiced = 5
	Cancelled = 6
	Processed = 7
	NonInvoiceable = 8
End Enum

Public Enum e_ServiceCreditScope
	Manual = 1
	Invoice = 2
    CustomerOrder = 3
    ServiceCharge = 4
    StockReceipt = 5
End Enum

Public Enum e_ServiceCreditStatus
	Entered = 1
	Priced = 2
	ReadyToInvoice = 3
	PreInvoice = 4
	Invoiced = 5
	Cancelled = 6
	Processed = 7
	NonInvoiceable = 8
End Enum

Public Enum e_TrackingStatus
    Pickup = 1
    Proposed = 2
    Ready = 3
    Notified = 4
    Active = 5
    Delivered = 6
    Completed = 7
    Confirmed = 8
    POD_Required = 9
    NotDelivered = 10
    Scheduled = 11
    UnableToPickup = 12
    Returning = 13
    PickedUp = 14
    PickupInProgress = 15
    PickupEmpty = 16
    PickupEmptyInProgress = 17
    PickedUpEmpty = 18
    SupplyEmpty = 19
    ReturnEmpty = 20
    CollectEmpty = 21
    CollectEmptyInProgress = 22
    CollectedEmpty = 23
    EmptyInTransit = 24
    Deleted = 25
    Loaded = 26
    Cancelled = 27
    Default_Status = 0
    Scan_On_To_Close_Depot = 28
    OnManifestReturning = 29
    OnManifestNDel = 30
    OnManifestUTP = 31
    Tracking = 32
    AtPickup = 33
    AtDelivery = 34
End Enum

Public Enum e_TriggerAction
    AuditLog_ManifestLine = 1
End Enum

Public Enum e_TriggerReferenceType
    ManifestLine = 1
End Enum

Public Enum e_UnavailableDateType
	FML = 1
	TMS = 2
End Enum

Public Enum enumDWZInputDataSourceType
	''' <summary>
	''' DWZBuilder and DWZReport start a separate block at 10, apart from the SQL and query builder
	''' sources at 1 to 3.
	''' </summary>
	Unknown = 0
	SQLView = 1
	SQLStoredProcedure = 2
	DevExpressQueryBuilder = 3
	DWZBuilder = 10
	DWZReport = 11
End Enum

Public Enum enumDataType
	NotAssigned = 0
	''' <summary>
	''' Brackets are needed because String and Date are Visual Basic keywords.
	''' </summary>
	[String] = 1
	[Date] = 2
	Number = 3
End Enum

''' <summary>
''' The underlying type is Long, so assigning a member to an Integer needs an explicit conversion
''' when Option Strict is on.
''' </summary>
Public Enum enumDeliveryChargeReferenceType As Long
	Debtor = 1
	SenderReceiver = 2
End Enum

''' <summary>
''' Flags lets values be combined with Or, and ToString lists the names of combined bits. Unknown =
''' 0 means no destination is chosen.
''' </summary>
<Flags()>
Public Enum enumICSFormsOutputDestination
	Unknown = 0
	PreviewWindow = 1
    DirectToPrinter = 2
    SaveToPDF = 4
	SaveToHTML = 5
	RealOutputs = PreviewWindow Or DirectToPrinter Or SaveToPDF Or SaveToHTML
	''' <summary>
	''' 1024 shares no bit with PreviewWindow, DirectToPrinter or SaveToPDF, so masking with
	''' RealOutputs removes it.
	''' </summary>
	AppendedReport = 1024
End Enum

Public Enum enumICSFormsReportFormat
	Unknown = 0
	Legacy = 1
	DataWizard = 10
End Enum

Public Enum enumICSFormsReportItem
	''' <summary>
	''' Values are grouped in numbered blocks by area: 1000s for consignment and manifest output,
	''' 1100s for TMS invoices, 4000 for purchase orders, 7000s for POS, 8000s for WMS, 9000s for
	''' finance and 15000s for VAT. Add a new item inside its area's block.
	''' </summary>
	Unknown = 0
    Asset = 1
    Consignment_Label = 1000
    Consignment = 1001
    Manifest_Line_Haul = 1002
    Manifest_Local = 1003
    Manifest_PickSlip = 1004
    WebBatchSummary = 1005
    WebConsignment = 1006
    PreDeliveryConfirmation = 1007
    TMS_POD = 1008
    Manual_Consignment_Label = 1009
	ConsignPreDelivery = 1010
    PickupNotification = 1011
    ManifestConsignmentNonScannedAlert = 1012
    Consignment_AuditLog = 1013
    Consignment_Label_Returns = 1014
    Consignment_InTransit_Alert = 1015
	WebConsignmentCopy = 1016
	Manifest_FatigueManagement = 1017
	PreDeliveryConf_HTML = 1018
    ConsignmentJobSheet = 1019
    Manifest_LoadPlan_Local = 1020
    Manifest_LoadPlan_LineHaul = 1021
	TMS_POP = 1022
	Consignment_Quote = 1023

	'TMS
	TMS_Invoice_Detailed = 1100
	TMS_Invoice_Consolidated = 1101
	TMS_CreditNote = 1102
    TMS_InvoiceSummary = 1103

    PurchaseOrderPrint = 4000


	'START POS
	PackageLabel = 7000
	PackageLabelLines = 7001
	SalesOrder = 7002
	SalesOrderDespatchDocket = 7003
	SalesOrderPickingSlip = 7004
	SalesOrderInvoice = 7005
	POSSalesOrderInvoice = 7006
	POSLaybyInvoice = 7007
	POSTillVariance = 7008
	SalesOrderQuote = 7009

	'POS - Reports
	POSSalesSummary = 7010
	POSDepartmentSummary = 7011
	POSStaffSummary = 7012
	POSDailySummary = 7013
    POSEODCash = 7014
    POSSalesHourly = 7015
    POSSalesTotalActually = 7016

    'ProductLabels
    ProductBarcodeLabel = 7017
	ProductStockLabel = 7018

	''' <summary>
	''' IMS_DeliveryRunReport is numbered inside the POS block (7019), not in a block of its own.
	''' </summary>
	IMS_DeliveryRunReport = 7019
	ProductBarcodeLabel_Small = 7020
	'END POS

	'WMS
	WMS_Invoice = 8000
	WMS_PickingSlip = 8001
	WMS_DespatchDocket = 8002
	WMS_CreditNote = 8003
	WMS_StockMovement_KitPick = 8004
	WMS_Consignment_AllocatorsDocket = 8005
    WMS_InvoiceSummary = 8006
    WMS_BulkPickSlip = 8007
	WMS_BulkPickDespatchDocket = 8008
	WMS_BulkPickDangerousGoods = 8009
	WMS_StockOrderReceiptLabel = 8010
	WMS_StockOrderReceiptDocket = 8011
	WMS_PalletDespatchDocument = 8012

	'Finance
	Fin_BankReconciliation = 9000
	Fin_DebtorManualInvoice = 9100
    ThirdPartyInvoice = 9101
    InvoiceStateSummary = 9102
    Fin_DebtorManualCreditNote = 9103
	Fin_DebtorManualQuote = 9104
	Fin_DebtorSalesOrderInvoice = 9105
	Fin_DebtorSalesOrderCreditNote = 9106
	Fin_DebtorStatement = 9107
	Fin_ConsignChildCustSummary = 9108
	Fin_GeneralJournal = 9109
	Fin_GeneralJournalDistribution = 9110
	Fin_CreditorPayment_Remittance = 9111
	Fin_CreditorPayment_Voucher = 9112
	Fin_Payout = 9113

	'VAT
	InputVATReport = 15000
	OutputVATReport = 15001
	InventoryVATReport = 15002
End Enum

Public Enum enumICSFormsType
	''' <summary>
	''' icsDefault and icsClientSpecific start a separate block at 10, apart from CustomisedByClient
	''' at 1.
	''' </summary>
	Unknown = 0
	CustomisedByClient = 1
	Export = 2
	icsDefault = 10
	icsClientSpecific = 11
End Enum

Public Enum enumTMSExtraChargePopulatedByContext
	Unknown = 0
	ChargeType = 1
End Enum

Public Enum enumWMSExtraChargePopulatedByContext
	Unknown = 0
	ChargeType = 1
End Enum
