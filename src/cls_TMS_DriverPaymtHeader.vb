''' <summary>
''' Holds one driver payment header row in public fields, with money and hour totals as Decimal,
''' Printed defaulting to No, and a Detail array of line objects that stays Nothing until assigned.
''' </summary>
Public Class cls_TMS_DriverPaymtHeader
	Public ID As Long
	Public PaymentNo As String = ""
	Public PaymentDate As Date
	Public DriverID As Long
	Public HourlyRate As Decimal
	Public Notes As String = ""
	Public TotalDeliveryHours As Decimal
	Public TotalPickupHours As Decimal
	Public TotalDeliveryCost As Decimal
	Public TotalPickupCost As Decimal
	Public StatusID As Long
	Public GLLocationID As Long
	Public CreatedBy As Long
	Public LastUpdatedBy As Long
	Public CreatedDate As Date
	Public LastUpdated As Date
	Public Printed As DBConnector.YesNoType = DBConnector.YesNoType.No
	Public NetAmount As Decimal
	Public TotalTax As Decimal
	Public TotalAmount As Decimal
	Public Detail() As DBStructure.cls_TMS_DriverPaymtDetail

End Class
