''' <summary>
''' Debtor transaction kinds, implicitly numbered from Invoice at 1 to ReverseDebtorJournal at 12.
''' Their values depend on position.
''' </summary>
Public Enum eDebtorTransactionRecordType
    Invoice = 1
    Journal
    Receipt
    Credit
    Settlement_Discount
    DebtorJournal
    InitialLoading
    WithholdingTax
    ReverseInvoiceUpdate
    ReverseCreditUpdate
    Adjustment
    ReverseDebtorJournal
End Enum
