''' <summary>
''' The document a payment adjustment belongs to.
''' </summary>
Public Enum ePaymentAdjustmentRefType
    Creditor_Payment = 1
    Debtor_CashReceipt = 2
    Prompt_Payment = 3
End Enum
