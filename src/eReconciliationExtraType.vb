''' <summary>
''' The NumField1 of a RECONCILIATION_EXTRA_TYPE row.
''' </summary>
Public Enum eReconciliationExtraType
    Income = 1
    Expense = 2
End Enum
