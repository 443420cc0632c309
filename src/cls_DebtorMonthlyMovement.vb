''' <summary>
''' Holds one debtor's month-to-date totals by transaction type for a single GL period and currency.
''' </summary>
Public Class cls_DebtorMonthlyMovement

    Public ID As Long
    Public DebtorID As Long
    Public GLPeriodID As Long
    Public MTDInvoices As Double
    Public MTDCredits As Double
    Public MTDSettlementDiscounts As Double
    Public MTDReceipts As Double
    Public MTDJournals As Double
    Public MTDSales As Double
    Public MTDAdjustments As Double
    Public MTDWithholdingTax As Double
    Public CurrencyID As Long

End Class
