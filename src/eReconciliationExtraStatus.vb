''' <summary>
''' The NumField1 of a RECONCILIATION_EXTRA_STATUS row: an extra item is Entered (1), Distributed
''' (2) by its journal, and back at Entered when the journal is cancelled.
''' </summary>
Public Enum eReconciliationExtraStatus
    Entered = 1
    Distributed = 2
    Cancelled = 3
End Enum
