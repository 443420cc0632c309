' Holds one extra charge on a consignment: charge, quantity, rate, tax and total values, plus
' underscore-prefixed fields.
Imports DBConnector

Public Class cls_TMS_ConsignmentExtraCharges

	Public ID As Long
	Public ConsignmentID As Long
	Public ChargeID As Long
	Public Description As String = ""
	Public Priority As Integer
	Public Quantity As Double
	Public FixedAmount As Double
	Public Rate As Double
	Public TaxID As Long
	Public TaxAmount As Double
	Public Total As Double
	Public Comment As String = ""
	Public Override As YesNoType
	Public GLAccountID As Long
	Public AutoPopulated As YesNoType = YesNoType.No
	Public AutoPopulatedByContext As Integer = 0
	Public AutoPopulatedLinkID As Long
	Public ConsignmentContainerID As Long
	Public _ChargeCode As String = ""
	Public _ApplyFuelLevy As YesNoType = YesNoType.No
	Public _PricedOK As YesNoType = YesNoType.No
	Public _PricingFailMsg As String = String.Empty
	Public _UseCostCentreFlag As YesNoType = YesNoType.No

	''' <summary>
	''' Every field is a value type or an immutable String, so this shallow copy shares no mutable
	''' state with the original.
	''' </summary>
	Public Function Clone() As cls_TMS_ConsignmentExtraCharges
		Return CType(Me.MemberwiseClone, cls_TMS_ConsignmentExtraCharges)
	End Function

End Class
