''' <summary>
''' Reconciliation states. Cancelled is -1, so Entered sits at 0, the default.
''' </summary>
Public Enum eBankReconciliationStatus
    Cancelled = -1
    Entered = 0
    Closed = 1
    Balanced = 2
    Unbalanced = 3
End Enum
