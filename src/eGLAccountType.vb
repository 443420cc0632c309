''' <summary>
''' GL account kinds: BalanceAccount is 1 and ProfitAndLossAccount is 2.
''' </summary>
Public Enum eGLAccountType
    BalanceAccount = 1
    ProfitAndLossAccount
End Enum
