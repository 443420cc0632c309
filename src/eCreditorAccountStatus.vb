''' <summary>
''' Creditor account state is Open at 1 or Closed at 2, so 0 matches neither.
''' </summary>
Public Enum eCreditorAccountStatus
    Open = 1
    Closed = 2
End Enum
