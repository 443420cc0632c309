''' <summary>
''' Invoice run kinds, implicitly numbered from Consignment at 1 to WMS_Inventory at 12.
''' </summary>
Public Enum eInvoiceRunType
    Consignment = 1
    Manual_Invoice
    Manual_CreditNotes
    All_Invoices
    WMS_Invoice
    IMS_Invoice
    SalesOrder
    Manual_Quote
    Manual_ServiceInvoice
    PurchaseCredit
    Manual_ServiceCreditNote
    WMS_Inventory
End Enum
