''' <summary>
''' Plain record pairing a driver ID with a day-off date.
''' </summary>
Public Class cls_TMS_WorkSchedule

	Public ID As Long
	Public DriverID As Long
	Public DayOffDate As Date

End Class
