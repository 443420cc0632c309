''' <summary>
''' Creditor invoice record kinds, zero-based, from Invoice at 0 to Template at 4.
''' </summary>
Public Enum eCreditorInvoiceRecType
    Invoice = 0
    AdjustmentNote
    ServiceInvoice
    ServiceAdjustment
    Template
End Enum
