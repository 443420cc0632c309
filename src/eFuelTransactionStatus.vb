''' <summary>
''' Fuel states: Cancelled is -1, Entered 1 and Reconciled 2. No member sits at 0.
''' </summary>
Public Enum eFuelTransactionStatus
    Cancelled = -1
    Entered = 1
    Reconciled
End Enum
