''' <summary>
''' One product entry within a cycle count, keyed by CycleCountID.
''' </summary>
Public Class cls_WMS_CycleCountLine

  Public ID As Long
  Public CycleCountID As Long
  Public ProductID As Long
  Public PrincipalID As Long


End Class
