''' <summary>
''' Customer order financial states numbered 1 to 10. The last two are pinned explicitly and match
''' the implicit run.
''' </summary>
Public Enum eCustOrdFinancialStatus
    Entered = 1
    Priced
    ReadyToInvoice
    PreInvoice
    Invoiced
    Cancelled
    Processed
    NonInvoiceable
    Cancelled_not_paid = 9
    InTransit = 10
End Enum
