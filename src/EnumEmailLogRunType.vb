''' <summary>
''' The RunType values used in Email Log. Refer cls_EmailLog.cs class.
''' </summary>
Public Enum EnumEmailLogRunType

    ''' <summary>
    ''' Values are explicit and run 1 to 32 with no gaps, so adding members elsewhere or reordering
    ''' them leaves the existing numbers unchanged.
    ''' </summary>
    Invoice = 1
    Statement = 2
    PurchaseOrder = 3
    Consignment = 4
    PurchaseForecast = 5
    PurchaseCredit = 6
    Remittance = 7
    PalletLoad = 8
    CRM_Notes = 9
    CreditorInvoice = 10
    SubcontractorPayment = 11
    CustomerOrder = 12
    SupportNote = 13
    CustomerOrderCancelled = 14
    DataWizard_Report = 15
    DataWizard_Form = 16
    PreDeliveryConfirmation = 17
    CustomerOrderImportExceptions = 18
    SalesOrder_Quote = 19
    ProFormaInvoice_SalesQuote = 20
    ProFormaInvoice_SalesOrder = 21
    Consignment_POD = 22
    PickupNotification = 23
    RejectedCustomerOrder = 24
    StockOrder = 25
    ConsignPreDelivery = 26
    ManifestConsignmentNonScannedAlert = 27
    Consignment_AuditLog = 28
    Consignment_InTransit_Alert = 29
    Document_Template = 30
    Consignment_Pickup_InTransit_Alert = 31
    ConsignInvoiceCustSummary = 32
End Enum
