' Cycle count settings with audit stamps, holding a list of weekday schedules.
Imports DBConnector

Public Class cls_WMS_CycleCountSetup

  Public ID As Long
  Public CycleLength As Integer
  Public DefaultCategoryID As Long
  Public NumMonthsAnalysis As Integer
  Public LastUpdated As Date
  Public LastUserID As Long
  Public DateEntered As Date
  Public EnteredByID As Long
  Public UngradedOnlyFlag As YesNoType = YesNoType.No

  ''' <summary>
  ''' Starts as an empty list, never Nothing.
  ''' </summary>
  Public CycleCountDays As New List(Of cls_WMS_CycleCountDays)


End Class
