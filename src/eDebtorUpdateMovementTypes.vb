''' <summary>
''' Debtor update movements, implicitly numbered from Invoices at 1 to Adjustments at 7.
''' </summary>
Public Enum eDebtorUpdateMovementTypes
    Invoices = 1
    Credits
    SettlementDiscounts
    Receipts
    Journals
    WithholdingTax
    Adjustments
End Enum
