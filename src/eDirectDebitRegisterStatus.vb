''' <summary>
''' Direct debit register state is Created at 0 (the default) or Cancelled at 1.
''' </summary>
Public Enum eDirectDebitRegisterStatus
    Created = 0
    Cancelled = 1
End Enum
