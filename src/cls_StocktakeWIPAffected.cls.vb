''' <summary>
''' Plain record for one StocktakeWIPAffected row, with no sync attributes.
''' </summary>
Public Class cls_StocktakeWIPAffected

#Region " Variables "

	Public ID As Long
	Public StocktakeID As Long
	Public StocktakeLineID As Long
	Public BatchCardID As Long
	Public JobID As Long
	Public AlterQty As Double

#End Region

End Class
