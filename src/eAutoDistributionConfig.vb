''' <summary>
''' Auto distribution configuration areas, implicitly numbered from CreditorInvoices at 1 to
''' Inventory at 9.
''' </summary>
Public Enum eAutoDistributionConfig
    CreditorInvoices = 1
    CreditorPayments
    CreditorsJournal
    DebtorsInvoices
    DebtorsJournal
    CashReceipt
    PromptPayment
    AccountReconciliation
    Inventory
End Enum
