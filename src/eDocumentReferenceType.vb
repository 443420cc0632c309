''' <summary>
''' Document reference kinds. Only Debtor_Invoice is pinned, at 1, and the other 30 follow
''' implicitly up to BankDeposit at 31. Every later value depends on its position, so inserting a
''' member mid-list renumbers all the members after it.
''' </summary>
Public Enum eDocumentReferenceType
    Debtor_Invoice = 1
    Journal
    Debtor_Receipt
    Credit
    UnAllocatedCash
    UnAllocatedDiscount
    Creditor_Payment
    Creditor_Invoice
    UnAllocated_Payment
    Creditor_AdjustmentNote
    Creditor_Journal
    Debtor_Journal
    Debtor_InitialLoading
    Creditor_InitialLoading
    ReconciliationExtra
    PromptPayment
    AssetDepreciation
    Manual_Entry
    Creditor_Payment_AutoEFT
    DebtorUnallocatedAdjustment
    CreditorUnallocatedAdjustment
    SalesOrder
    SalesOrderTransfer
    PurchaseOrderReceived
    PurchaseOrderTransfer
    StockAdjustment
    Stocktake
    StockMovement
    StockRevaluation
    PurchaseOrderInvoiced
    BankDeposit
End Enum
