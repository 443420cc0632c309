''' <summary>
''' Declares the shared enumerations that give names to the integer codes used across the program.
''' These cover buffer sizes, bin location and storage kinds, cost display method, email/export and
''' email-log run types, CRM note and budget owner kinds, audit-log sources and actions, automation
''' action types and debtor account status. None declares an underlying type, so all are
''' Integer-based and carry no logic. Several reuse a member name with a different number in another
''' enum, so a value from one cannot be read as another by its number.
''' </summary>
Public Enum BufferSize
    ''' <summary>
    ''' Small is 1024 and Large is 1024 * 1024 = 1,048,576, which fits in the Integer range.
    ''' </summary>
    Small = 1024
    Large = 1024 * 1024
End Enum

''' <summary>
''' Numbering starts at 1 with no zero member, so a variable of this type that was never assigned
''' holds 0 and matches none of the names.
''' </summary>
Public Enum BinLocationType
    Receipt = 1
    Dispatch = 2
    Storage = 3
    Transit = 4
    WorkInProgress = 5
    CrossDock = 6
    DropShip = 7
End Enum

''' <summary>
''' Undefined = 0 is also the value an unassigned BinStorageType variable takes, so it serves as the
''' not-set state.
''' </summary>
Public Enum BinStorageType
    Undefined = 0
    Racking = 1
    BlockStacked = 2
End Enum

''' <summary>
''' The member marked as default is 1, not 0, and there is no zero member, so a freshly declared
''' variable of this type holds 0 and names neither method until one is assigned.
''' </summary>
Public Enum EnumCostDiplayMethod
    LastLandedCost = 1 'Default
    LastPurchaseCost = 2
End Enum

''' <summary>
''' Unknown = 0 is the value of an unassigned variable. Members run from 1 to 43 without gaps, then
''' jump to 9020.
''' </summary>
Public Enum EnumEmailAndExportType

    Unknown = 0
    Invoice = 1
    CreditNotes = 2
    DebtorStatement = 3
    Consignment_ForDepot = 4 'consignmentDepotPrint.dll
    Consignment_ForWebUser = 5 'consignmentWebUserExport.dll
    ServiceInvoice = 6
    PurchaseOrder = 7
    PurchaseForecast = 8
    PurchaseCredit = 9
    Remittance = 10
    Consignment_ForWebUser_ConnoteChanged = 11 'consignmentWebUserExport.dll
    PalletLoad = 12
    CRM_Notes = 13
    CreditorInvoice = 14
    SubcontractorPayment = 15
    CustomerOrder = 16
    SupportNote_NewEntry = 17
    SupportNote_Overdue = 18
    SupportNote_Closed = 19
    CustomerOrderCancelled = 20
    ServiceCreditNote = 21
    DataWizardReport = 22
    DataWizardForm = 23
    PreDeliveryConfirmation = 24
    CustomerOrderImportExceptions = 25
    SalesOrderQuote = 26 'class handler is PrintSalesOrderQuote
    ProFormaInvoice_SalesQuote = 27 'class handler is PrintProFormaInvoice
    ProFormaInvoice_SalesOrder = 28
    Consignment_POD = 29
    RejectedCustomerOrder = 30 ' PrintPurchaseCreditNote created
    PickupNotification = 31
    StockOrder = 32
    Consignment_ForDebtor = 33 '(Phase 9)
    ConsignPreDelivery = 34
    ManifestNonScannedConsignmentAlert = 35
    Consignment_AuditLog = 36
    Consignment_InTransit_Alert = 37
    Document_Template = 38
    Consignment_Pickup_InTransit_Alert = 39
    ConsignInvoiceCustSummary = 40

    'icsOther system enums
    Consignment_Created_Alert = 41
    Consignment_PickupsDeliveriesStarted_Alert = 42
    Consignment_NextJob_Alert = 43
    ''' <summary>
    ''' 9020 lies far outside the 1 to 43 run, so continuing that sequence with new members does not
    ''' reach it.
    ''' </summary>
    CreditorPaymentHold = 9020

End Enum
''' <summary>
''' This enum is parallel to EnumEmailAndExportType but numbered differently: PurchaseOrder is 5
''' here and 7 there, and Invoice is 9 here. Casting Invoice (9) to EnumEmailAndExportType gives
''' PurchaseCredit, so conversion between the two has to go by member, not by number. Values 1 to 3
''' and 7 are unused.
''' </summary>
Public Enum EnumEmailLogDetailRunType
    None = 0
    SalesOrder = 4
    PurchaseOrder = 5
    Statement = 6
    ConsignmentNote = 8
    Invoice = 9
    PurchaseForecast = 10
    PurchaseCredit = 11
    RemittanceAdvice = 12
    PalletLoad = 13
    CRM_Notes = 14
    CreditorInvoice = 15
    SubcontractorPayment = 16
    CustomerOrder = 17
    SupportNote = 18
    CustomerOrderCancelled = 19
    DataWizardReport = 20
    DataWizardForm = 21
    PreDeliveryConfirmation = 22
    CustomerOrderImportExceptions = 23
    SalesOrder_Quote = 24 ' PrintSalesQuote created
    ProFormaInvoice_SalesQuote = 25 ' PrintSalesQuote created
    ProFormaInvoice_SalesOrder = 26
    Consignment_POD = 27
    PickupNotification = 28
    RejectedCustomerOrder = 29
    StockOrder = 30
    ConsignPreDelivery = 31
    ManifestConsignmentNonScannedAlert = 32
    Consignment_AuditLog = 33
    Consignment_InTransit_Alert = 34
    Document_Template = 35
    Consignment_Pickup_InTransit_Alert = 36
    ConsignInvoiceCustSummary = 37
End Enum

''' <summary>
''' Debtor is 0 here and in EnumBudgetType but 2 in EnumAuditLog_SourceName. Creditor is 2 here but
''' 1 in both of those, so the owner kinds do not line up by number.
''' </summary>
Public Enum CRM_NotesType
    Debtor = 0
    Prospect = 1
    Creditor = 2
End Enum

Public Enum EnumBudgetType
    Debtor = 0
    Creditor = 1
End Enum
''' <summary>
''' Values run from 1 to 112 without gaps and with no zero member, so an unassigned value names no
''' source.
''' </summary>
Public Enum EnumAuditLog_SourceName
    Creditor = 1
    Debtor = 2
    BAS_Calender = 3
    Manual_Quote = 4
    General_Journal = 5
    Debtor_Notes = 6
    Invoice_Run = 7 'Consignment Invoice
    Manual_Invoice = 8
    Manual_CreditNote = 9
    Cash_Receipt = 10
    Debtor_Journal = 11
    Debtor_Budgets = 12 'Process Master
    Creditor_Notes = 13 'Process Master
    System_Notes = 14
    Creditor_Invoice = 15
    Creditor_Adjustment_Note = 16
    Creditor_Bulk_Payment = 17
    Creditor_Payment = 18
    Creditor_Prompt_Payment = 19
    Cheque_Run = 20
    Cheque_Register = 21
    Process_EFT_Payments = 22
    Creditor_Journals = 23
    Manual_Bas = 24
    Standing_Journal = 25
    GL_Budgets = 26 'Process Master
    Profit_And_Loss_Print_Format = 27
    Balance_Sheet_Print_Format = 28
    GL_Chart = 29
    GL_Cost_Centre = 30
    GL_Location = 31
    Accounts = 32
    GL_Matrix = 33 'Process Master
    Debtor_Period_Close = 34 'Process Master
    Creditor_Period_Close = 35 'Process Master
    GL_Period_Close = 36 'Process Master
    Account_Reconciliation = 37 'Process Master
    Branch = 38
    Bank_Account = 39
    Credit_Card_Account = 40
    Debtors_Initial_Balance_Loading = 41
    Creditors_Initial_Balance_Loading = 42
    GL_Calender = 43
    Parameters_Financials = 44
    Pre_Cash_Receipt = 45
    Pre_Creditor_Bulk_Payment = 46 ' Bulk Payment | this is the default prospay dis description name
    Cheques_Listing = 47
    GL_Dis_Invoices_And_Adjustment_Notes = 48
    GL_Dis_Payments = 49
    GL_Dis_Journals = 50
    GL_Dis_Prompt_Payments = 51
    Pre_Journal_Listing = 52
    Journal_Listing = 53
    End_Of_Year_Journal = 54
    Creditor_Budgets = 55
    Creditor_Period_Open = 56 'process master
    Debtor_Period_Open = 57
    GL_Period_Open = 58 ' Process Master
    Asset = 59
    Asset_Product = 60
    Asset_Depreciation = 61
    Asset_Bulk_Depr = 62
    Invoice = 63
    GL_Dis_Invoices_And_Creditor_Notes = 64
    Journal = 65
    BAS_Period = 66
    Period_Status_Open = 67 ' Process Master
    Period_Status_Close = 68 ' Process Master
    Debtor_Receipts_Open = 69
    Debtor_Receipts_Close = 70
    Debtor_Invoicing_Open = 71
    Debtor_Invoicing_Close = 72
    Creditor_Invoices_Open = 73
    Creditor_Invoices_Close = 74
    Creditor_Payments_Open = 75
    Creditor_Payments_Close = 76
    Invoice_Update = 77
    Debtor_Journal_Update = 78 ' Process Master
    Invoice_And_Adjustment_Notes_Update = 79 ' Process Master
    Creditor_Journals_Update = 80
    Journal_Update = 81 ' Process Master
    Initial_Loading_Debtors_Update = 82 ' Process Master
    Initial_Loading_Creditors_Update = 83 ' Process Master
    ManifestFinancialStatus_Update = 84
    GL_Mapping = 85
    DIRECT_DEBIT_EFT = 86 ' icsPayment EFT
    DocumentStorage = 87
    Manual_Service_CreditNote = 88
    Creditor_Service_Adjustment = 89
    Manual_Service_Invoice = 90
    Manual_Tax = 91
    Creditor_Service_Invoice = 92
    Multi_Company_Account_Mapping = 93
    Multi_Company_Cost_Centre_Mapping = 94
    Multi_Company_Company_Child = 95
    SalesOrder = 96
    FML_Formula = 97
    FML_Procedure = 98
    Fleet = 99

    Creditor_InvoiceAndPayment = 100 ' This is for PrintCreditorDetailsForSystemEmails
    Cash_Flow_Print_Format = 101
    Customer_Order = 102
    Consignment = 103
    Manifest = 104
    ProductSerialNoEdit = 105
    Customer_Order_Bulk_Slip = 106
    ManifestLine_Status_Update = 107
    icsMobile = 108
    InventoryDistributions = 109 'Adjustment- Conden & PONS
    User = 110
    Debtor_Journal_Reverse = 111
    Creditor_Journal_Reverse = 112

End Enum
''' <summary>
''' Only None has an explicit number; each later member is the previous one plus one. That makes
''' FTP_Upload 1, Email_SendEmail 5 and FTP_Upload_And_Save 22. Inserting or reordering a member
''' shifts every value after it, so stored numbers keep their meaning only if new members are added
''' at the end.
''' </summary>
Public Enum EnumActionType
    None = 0
    FTP_Upload 'Upload files to FTP (All files/selected files/filtered files etc...)
    FTP_Download 'Download files from FTP  (All files/selected files/filtered files etc..)
    FTP_File_Delete 'Delete files from FTP  (All files/selected files/filtered files etc..)
    Email_GetEmail 'Getting emails
    Email_SendEmail 'Send Email
    File_Zip 'create zip file
    File_Unzip 'Unzip file to local drive
    File_Copy 'Copy the files
    File_Move 'Move the files
    File_Delete 'Delete Files
    Folder_Create 'create folders
    Folder_Delete 'delete folders
    WebServices_Post
    WebServices_Get
    FTP_Folder_Delete
    FTP_File_Move
    FTP_Folder_Move
    FTP_Folder_Create
    File_Execute
    Email_ExtractAttachment 'Save email attachments to file
    ''' <summary>
    ''' By the implicit numbering this is 21, and FTP_Upload_And_Save is 22.
    ''' </summary>
    FTP_Download_And_Remove
    FTP_Upload_And_Save
End Enum


''' <summary>
''' Open = 0 means an unassigned status reads as Open. Values run 0 to 5 without gaps.
''' </summary>
Public Enum EnumDebtorAccountStatus
    Open = 0
    Closed = 1
    OnHold = 2
    In_Legal = 3
    In_Administration = 4
    SupportHold = 5
End Enum
''' <summary>
''' Open is 16 and Closed 17 here, while EnumDebtorAccountStatus uses 0 and 1 for the same names.
''' Values run from 1 to 33 with no zero member.
''' </summary>
Public Enum EnumAuditLog_Action
    Entry = 1
    Edit = 2
    View = 3
    Delete = 4
    Print = 5
    Export = 6
    OpenForm = 7
    CloseForm = 8
    Cancel = 9
    Void = 10
    Reinstate = 11
    Create_Journal = 12
    Preview_Journal = 13
    Cancel_Journal = 14
    Approve = 15 ' Used to approve purchase orders
    Open = 16 'Used to open purchase orders
    Closed = 17 ' Used to close purchase orders
    Change_Status = 18
    Cancel_Posted_Journal = 19
    Allocated_To_Scanners = 20
    Pick_Job_Completed = 21
    Despatched = 22
    Delivered = 23
    ReverseDespatched = 24
    RePrint = 25
    UnAllocatedToScanners = 26
    ReversePick = 27
    AddedToBulkPick = 28
    RemovedFromBulkPick = 29
    Pick_Job_Generated = 30
    LabelVerification = 31
    FullDatabaseRefresh = 32
    ClearUpdateQueue = 33

End Enum
