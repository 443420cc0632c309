''' <summary>
''' One line of a cycle: a product group, quantity and position, with its own list of variants.
''' </summary>
Public Class cls_MFG_ProductionLineCycleLine
  Public ID As Integer
  Public ProductLineCycleID As Integer
  Public ProductionLineID As Integer
  Public ProductGroupID As Integer
  Public Qty As Integer
  Public Position As Integer
  Public ProductionLineCycleVariants As New List(Of cls_MFG_ProductionLineCycleVariant)
End Class
