''' <summary>
''' Carries fields only, with no logic: two flag-and-DataView pairs, a date and a cancel flag.
''' </summary>
Public Class cls_UpdateProductCost
	Public UpdateStdProducts As Boolean
	Public StdProducts As DataView
	Public UpdateCustProducts As Boolean
	Public CustProducts As DataView
	Public CostDate As Date
	Public CancelSave As Boolean
End Class
