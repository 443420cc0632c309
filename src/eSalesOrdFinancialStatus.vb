''' <summary>
''' Financial status of a sales order.
''' </summary>
Public Enum eSalesOrdFinancialStatus
    Priced = 1
    NonInvoiced = 2
    NonInvoiceable = 3
    Invoiced = 4
    Cancelled = 5
    Open = 6
    Accepted = 7
End Enum
