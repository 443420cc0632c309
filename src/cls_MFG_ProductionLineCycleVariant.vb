''' <summary>
''' One variant of a cycle line, tying a product and BOM to a quantity and position.
''' </summary>
Public Class cls_MFG_ProductionLineCycleVariant
  Public ID As Integer
  Public ProductLineCycleLineID As Integer
  Public ProductID As Integer
  Public BOMID As Integer
  Public Qty As Integer
  Public Position As Integer
End Class
