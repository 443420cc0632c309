''' <summary>
''' Ageing buckets run from Current at 0 to OneTwentyPlusDays at 4. AccountBalance at -1 and BBF at
''' -2 sit below them.
''' </summary>
Public Enum eCreditorAcctTxnAgeing
    AccountBalance = -1
    Current = 0
    ThirtyDays = 1
    SixtyDays = 2
    NinetyDays = 3
    OneTwentyPlusDays = 4
    BBF = -2
End Enum
