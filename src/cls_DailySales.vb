''' <summary>
''' Holds one day's sales totals by payment type, along with invoice, GST and excise totals and the
''' GL period they belong to. _MonthToDate and _YearToDate are nested instances of the same type for
''' cumulative figures, and both start as Nothing.
''' </summary>
Public Class cls_DailySales

    '#####################################################################################################################################################################
    '##################################################################### PROPERTIES ####################################################################################
    Public ID As Long
    Public SalesDate As Date


    Public CashAmount As Double
    Public CreditAmount As Double
    Public ChequeAmount As Double
    Public EftposAmount As Double
    Public AccountInvoices As Double
    Public AccountPayments As Double
    Public TotalInvoices As Double
    Public TotalGST As Double
    Public TotalExcise As Double
    Public GLPeriodID As Long

    Public _MonthToDate As cls_DailySales
    Public _YearToDate As cls_DailySales


End Class
