''' <summary>
''' Entry side: Debit is 1 and Credit is 2, so 0 matches neither.
''' </summary>
Public Enum eDebitCredit
    Debit = 1
    Credit
End Enum
