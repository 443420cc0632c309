''' <summary>
''' Holds one day of a production line year, with unavailability status, default daily quantity and
''' stages, and an active flag defaulting to Yes.
''' </summary>
Public Class cls_MFG_ProductionLineDay
  Public ID As Long
  Public ProductionLineYearID As Long
  Public DayDate As DateTime
  Public UnAvailableStatusID As Long
  Public DefaultDailyQty As Integer = 0
  Public DefaultDailyStages As Integer = 0
  Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
  Public _ProductionLineCalendarID As Long = 0
  Public _ScheduledQty As Integer = 0
End Class
