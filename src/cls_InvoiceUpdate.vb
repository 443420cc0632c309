''' <summary>
''' Groups an invoice's ID and number with a debtor transaction, monthly and yearly movements, BAS
''' and Thai tax detail arrays, daily sales, a consignment flag and a type.
''' </summary>
Public Class cls_InvoiceUpdate
    Public InvoiceID As Long = 0
    Public InvoiceNo As String = ""
    Public DebtorTransaction As New cls_DebtorTransaction
    Public MonthlyMovement As New cls_DebtorMonthlyMovement
    Public YearlyMovement As New cls_YearlyMovement
    Public BAS_Detail() As cls_FMS_BAS_Detail
    Public ThaiTax_Detail() As cls_ThaiTax_Detail
    Public DailySales As New cls_DailySales
    Public UpdateConsignmentCosts As Boolean
    Public Type_InvCred As Long
End Class
