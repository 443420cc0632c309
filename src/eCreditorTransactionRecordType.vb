''' <summary>
''' Creditor transaction kinds, implicitly numbered from Invoice at 1 to ReverseCreditorJournal at
''' 13. Inserting a member mid-list would renumber every later one.
''' </summary>
Public Enum eCreditorTransactionRecordType
    Invoice = 1
    Journal
    Payment
    Credit
    CreditorJournal
    InitialLoading
    ServiceInvoice
    WithholdingTax
    ReverseInvoice
    ReverseCredit
    Adjustments
    ServiceAdjustment
    ReverseCreditorJournal
End Enum
