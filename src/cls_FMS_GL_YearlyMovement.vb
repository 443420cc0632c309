''' <summary>
''' Yearly GL totals for a location, account, currency and GL year: year-to-date and end-of-year
''' movement plus the opening balance.
''' </summary>
Public Class cls_FMS_GL_YearlyMovement

       Public ID As Long
       Public GLLocationID As Long
       Public GLAccountID As Long
       Public CurrencyID As Long
       Public YTDMovementAmount As Double
       Public EOYMovementAmount As Double
       Public OpeningBalance As Double
       Public GLYearID As Long

End Class
