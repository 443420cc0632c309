''' <summary>
''' What creditor transactions are listed by.
''' </summary>
Public Enum eSearchCreditorTxnType
    Creditor = 1
    Payment_Type = 2
End Enum
