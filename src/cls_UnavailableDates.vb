' Holds one unavailable-day record: date, warehouse, work centre, shift, reason, percentage of the
' day, depot and debtor links, and audit fields; Active defaults to Yes.
Imports DBConnector

Public Class cls_UnavailableDates
	Public ID As Long
	Public WarehouseID As Long
	Public DateDayUnavail As Date
	Public WorkCentreID As Long
	Public ShiftID As Long
	Public UnavailReasonID As Long
	Public PercentDayUnavail As Double
	Public EnteredByID As Long
	Public EnteredDate As Date
	Public LastUserID As Long
	Public LastUpdated As Date
	Public Active As YesNoType = YesNoType.Yes
	Public TypeID As Long
	Public SenderDepotID As Long
	Public ReceiverDepotID As Long
	Public DebtorID As Long
	Public SenderReceiverID As Long
End Class
