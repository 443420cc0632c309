Imports DBConnector

Public Class cls_WMS_CycleCountDays

  Public ID As Long
  Public WarehouseID As Long
  Public PrincipalID As Long
  ''' <summary>
  ''' Every day flag defaults to No, so a new record selects no days until one is set.
  ''' </summary>
  Public MondayFlag As YesNoType = YesNoType._No
  Public TuesdayFlag As YesNoType = YesNoType._No
  Public WednesdayFlag As YesNoType = YesNoType._No
  Public ThursdayFlag As YesNoType = YesNoType._No
  Public FridayFlag As YesNoType = YesNoType._No
  Public SaturdayFlag As YesNoType = YesNoType._No
  Public SundayFlag As YesNoType = YesNoType._No


End Class
