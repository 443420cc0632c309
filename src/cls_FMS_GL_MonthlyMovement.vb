''' <summary>
''' GL movement figures for one location, account, period and currency: month-to-date and
''' end-of-year movement, budget, and a revised flag with its revised amount. Clone is a shallow
''' MemberwiseClone; every field is a value, so the copy stands alone. Clone returns Nothing on
''' error.
''' </summary>
Public Class cls_FMS_GL_MonthlyMovement
	Public ID As Long
	Public GLLocationID As Long
	Public GLAccountID As Long
	Public GLPeriodID As Long
	Public CurrencyID As Long
	Public MTDMovementAmount As Double
       Public EOYMovementAmount As Double
       Public BudgetAmount As Double
       Public Revised As DBConnector.YesNoType = DBConnector.YesNoType.No
       Public RevisedAmount As Double
       Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_GL_MonthlyMovement
           Dim ocClone As New cls_FMS_GL_MonthlyMovement

           Try
               ocClone = MemberwiseClone()
               Return ocClone

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
           End Try
       End Function
End Class
