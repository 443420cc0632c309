''' <summary>
''' Invoice record filters: All is 0, then Invoice 1 through WMS_Charges 7.
''' </summary>
Public Enum eInvoiceRecordType
    All = 0
    Invoice = 1
    CreditNotes
    Quote
    ServiceInvoice
    ServiceCreditNote
    WMS_Inventory
    WMS_Charges
End Enum
