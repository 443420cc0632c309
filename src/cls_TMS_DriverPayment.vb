' Row object for TMS_DriverPayment as filled by clsDriverPayment; Active defaults to Yes, and null
' dates keep the Date default.
Imports DBConnector

Public Class cls_TMS_DriverPayment

	Public ID As Long
	Public PaymentNo As String = ""
	Public PaymentDate As Date
	Public DriverID As Long
	Public RunsheetID As Long
	Public OperatingDepotID As Long
	Public ReasonID As Long
	Public Amount As Double
	Public Remarks As String = ""
	Public Active As YesNoType = YesNoType.Yes
	Public LastUpdated As Date

End Class
