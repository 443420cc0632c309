''' <summary>
''' Debtor ageing buckets run from Current at 0 to OneTwentyPlusDays at 4, with AccountBalance at
''' -1.
''' </summary>
Public Enum eDebtorAcctTxnAgeing
    AccountBalance = -1
    Current = 0
    ThirtyDays = 1
    SixtyDays = 2
    NinetyDays = 3
    OneTwentyPlusDays = 4
End Enum
