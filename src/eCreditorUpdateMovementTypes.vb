''' <summary>
''' Creditor update movements, implicitly numbered from Invoices at 1 to Adjustments at 6.
''' </summary>
Public Enum eCreditorUpdateMovementTypes
    Invoices = 1
    Credits
    Payments
    Journals
    WithholdingTax
    Adjustments
End Enum
