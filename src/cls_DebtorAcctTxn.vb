''' <summary>
''' Groups a debtor, a GL calendar period and monthly movements, each created new.
''' </summary>
Public Class cls_DebtorAcctTxn

    Public Debtor As New cls_Debtor
    Public Period As New cls_FMS_GL_Calendar
    Public MonthlyMovements As New cls_DebtorMonthlyMovement

End Class
