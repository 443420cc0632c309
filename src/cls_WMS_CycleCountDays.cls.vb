' Weekday schedule for cycle counts of one warehouse and principal, in which every day flag starts
' at No until set.
Imports DBConnector

Public Class cls_WMS_CycleCountDays

  Public ID As Long
  Public WarehouseID As Long
  Public PrincipalID As Long
  Public MondayFlag As YesNoType = YesNoType.No
  Public TuesdayFlag As YesNoType = YesNoType.No
  Public WednesdayFlag As YesNoType = YesNoType.No
  Public ThursdayFlag As YesNoType = YesNoType.No
  Public FridayFlag As YesNoType = YesNoType.No
  Public SaturdayFlag As YesNoType = YesNoType.No
  Public SundayFlag As YesNoType = YesNoType.No


End Class
