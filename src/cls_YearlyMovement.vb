''' <summary>
''' A debtor's year-to-date totals for one GL year and currency, split by kind of document, together
''' with the current balance. It has plain fields only.
''' </summary>
Public Class cls_YearlyMovement
       Public ID As Long
       Public DebtorID As Long
       Public GLYearID As Long
       Public YTDInvoices As Double
       Public YTDCredits As Double
       Public YTDSettlementDiscounts As Double
       Public YTDReceipts As Double
       Public YTDJournals As Double
       Public YTDSales As Double
       Public YTDAdjustments As Double
       Public YTDWithholdingTax As Double
       Public CurrentBalance As Double
       Public CurrencyID As Long
End Class
