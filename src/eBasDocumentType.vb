''' <summary>
''' BAS document sources, zero-based, from ManualBAS at 0 to PromptPayment at 6.
''' </summary>
Public Enum eBasDocumentType
    ManualBAS = 0
    DebtorInvoice
    CreditorInvoice
    DebtorAdjustmentNote
    CreditorAdjustmentNote
    BankReconciliationExtraItem
    PromptPayment
End Enum
